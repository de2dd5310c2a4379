Imports System.Windows.Forms

Partial Class InitializationBox
    Inherits System.Windows.Forms.Form

    Private ReadOnly Logo As New PictureBox()
    Private ReadOnly Title As New Label()
    Private ReadOnly Status_ As New Label()
    Private ReadOnly Bar As New ProgressBar()

End Class
