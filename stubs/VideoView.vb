' Stand-in for LibVLCSharp.WinForms.VideoView (that package is not served here): a plain control
' whose window the MediaPlayer draws into, its Hwnd on Windows and its X window on Linux, where
' Mono's control handle is the X window id.
Imports LibVLCSharp.Shared

Namespace Global.LibVLCSharp.WinForms

    Public Class VideoView
        Inherits Control

        Private _MediaPlayer As MediaPlayer

        ''' <summary>The player that draws into this control; Nothing lets it go.</summary>
        Public Property MediaPlayer As MediaPlayer
            Get
                Return _MediaPlayer
            End Get
            Set(ByVal value As MediaPlayer)
                If value Is _MediaPlayer Then Return
                Attach(False)
                _MediaPlayer = value
                Attach(True)
            End Set
        End Property

        Protected Overrides Sub OnHandleCreated(ByVal e As EventArgs)
            MyBase.OnHandleCreated(e)
            Attach(True)
        End Sub

        Protected Overrides Sub OnHandleDestroyed(ByVal e As EventArgs)
            Attach(False)
            MyBase.OnHandleDestroyed(e)
        End Sub

        ' Hands the player this control's window, or takes it back.
        Private Sub Attach(ByVal Yes As Boolean)
            If _MediaPlayer Is Nothing OrElse Not IsHandleCreated Then Return
            Dim Window As IntPtr = If(Yes, Handle, IntPtr.Zero)
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                _MediaPlayer.Hwnd = Window
            Else
                _MediaPlayer.XWindow = CUInt(Window.ToInt64())
            End If
        End Sub

    End Class

End Namespace
