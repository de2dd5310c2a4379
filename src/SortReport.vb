''' <summary>
''' What a pass over the mail already on disk did: how many messages were
''' moved, where, and how many were left behind.
''' Travels inside the ScanReport the checking of the mail returns.
''' </summary>
Public Class SortReport

    Public Property Moved As Integer = 0
    Public Property Spammed As Integer = 0
    Public Property Filed As Integer = 0
    Public Property Doubtful As Integer = 0
    Public Property Stuck As Integer = 0

    ''' <summary>
    ''' True when another pass over the same mail was already running, so
    ''' nothing was done now, or when the pass was cut short by an error:
    ''' the caller must not treat the pass as finished.
    ''' </summary>
    Public Property Busy As Boolean = False

    ''' <summary>
    ''' Adds another pass's counts to this one; if the other pass was busy,
    ''' so is this one.
    ''' </summary>
    Public Sub Absorb(Other As SortReport)
        ' A missing report adds nothing.
        If IsNothing(Other) Then
            Return
        End If
        Moved += Other.Moved
        Spammed += Other.Spammed
        Filed += Other.Filed
        Doubtful += Other.Doubtful
        Stuck += Other.Stuck
        ' Busy is sticky: once any pass was busy, the total is too.
        If Other.Busy Then
            Busy = True
        End If
    End Sub

    ''' <summary>
    ''' Says, in a few plain words what the pass that ran did.
    ''' </summary>
    Public ReadOnly Property Summary As String
        Get
            ' Empty when every count is zero.
            Dim Pieces As New List(Of String)()
            If Moved > 0 Then
                Pieces.Add(Moved.ToString() & If(Moved = 1, " message", " messages") & " from people you know moved to the Inbox.")
            End If
            If Spammed > 0 Then
                Pieces.Add(Spammed.ToString() & If(Spammed = 1, " scam or spam message", " scam or spam messages") & " moved to Spam.")
            End If
            If Filed > 0 Then
                Pieces.Add(Filed.ToString() & If(Filed = 1, " newsletter", " newsletters") & " filed in Newsletters.")
            End If
            If Doubtful > 0 Then
                Pieces.Add(Doubtful.ToString() & If(Doubtful = 1, " was", " were") & " left in Unknown Senders: the host says " & If(Doubtful = 1, "it was not really from the person it names.", "they were not really from the people they name."))
            End If
            If Stuck > 0 Then
                Pieces.Add(Stuck.ToString() & If(Stuck = 1, " message", " messages") & " could not be moved just now.")
            End If
            Return String.Join(" ", Pieces)
        End Get
    End Property

End Class
