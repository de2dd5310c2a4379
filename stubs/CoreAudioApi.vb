' Stand-in for NAudio's Core Audio device enumerator (COM, not on this machine) and the types
' Decks' device watcher uses. This machine has no audio devices to change, so a registered
' client is kept and never called: no device notifications.
Namespace Global.NAudio.CoreAudioApi

    Public Enum DataFlow
        Render
        Capture
        All
    End Enum

    Public Enum Role
        Console
        Multimedia
        Communications
    End Enum

    <Flags>
    Public Enum DeviceState
        Active = 1
        Disabled = 2
        NotPresent = 4
        Unplugged = 8
        All = 15
    End Enum

    Public Structure PropertyKey
        Public FormatId As Guid
        Public PropertyId As Integer
    End Structure

    Public Class MMDeviceEnumerator
        Implements IDisposable

        Private ReadOnly Clients As New List(Of Interfaces.IMMNotificationClient)

        Public Sub RegisterEndpointNotificationCallback(Client As Interfaces.IMMNotificationClient)
            SyncLock Clients
                Clients.Add(Client)
            End SyncLock
        End Sub

        Public Sub UnregisterEndpointNotificationCallback(Client As Interfaces.IMMNotificationClient)
            SyncLock Clients
                Clients.Remove(Client)
            End SyncLock
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock Clients
                Clients.Clear()
            End SyncLock
        End Sub
    End Class

End Namespace

Namespace Global.NAudio.CoreAudioApi.Interfaces

    Public Interface IMMNotificationClient
        Sub OnDeviceStateChanged(DeviceId As String, NewState As DeviceState)
        Sub OnDeviceAdded(DeviceId As String)
        Sub OnDeviceRemoved(DeviceId As String)
        Sub OnDefaultDeviceChanged(Flow As DataFlow, Role As Role, DefaultDeviceId As String)
        Sub OnPropertyValueChanged(DeviceId As String, Key As PropertyKey)
    End Interface

End Namespace
