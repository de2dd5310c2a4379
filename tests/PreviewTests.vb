''' <summary>
''' Runs PreviewBox through its loading, which finishes after Present returns: each test gives it
''' delegates that decide what counts as text or as previewable and that load pictures, shows it on
''' a form with Shown, and polls with Until while events are pumped. The Pictures delegate records
''' under a lock each path it is asked for, because it may be called from another thread. This lets
''' the tests check which file a picture comes from and that a refused file asks for nothing.
''' </summary>
Public Class PreviewTests

    <Fact>
    Sub PreviewBoxPresentsTextPictureAndAlbumArtThenClears()
        Dim Dir = Scratch()
        Dim Notes = Path.Combine(Dir, "notes.txt")
        File.WriteAllText(Notes, "First line" & vbLf & "second line")
        Dim Photo = Picture(Path.Combine(Dir, "photo.jpg"), Color.Green, 120, 80)
        Dim Song = Wav(Path.Combine(Dir, "Album", "01 - Song.wav"))
        Dim Cover = Picture(Path.Combine(Dir, "Album", "cover.jpg"), Color.Red)
        Dim Asked As New List(Of String)
        Dim Box As New PreviewBox With {
            .AsText = Function(P) P.EndsWith(".txt"),
            .Pictures = Function(P, Edge)
                            SyncLock Asked
                                Asked.Add(P)
                            End SyncLock
                            Return New Bitmap(P)
                        End Function}
        Using Shown(Box)
            Box.Present(Notes)
            ' The text arrives later, so the test polls for it with events pumped.
            Assert.True(Until(Function() Box.Showing <> "", 5000))
            Assert.StartsWith("First line", Box.Showing)
            Assert.Equal("notes.txt", Box.Caption)

            Box.Present(Photo)
            ' A new Present clears the old text at once, before the new picture has arrived.
            Assert.Equal("", Box.Showing)
            Assert.True(Until(Function() Box.HasPicture, 5000))
            Box.Present(Song)
            ' Presenting the song drops the photo straight away; the song's own picture then loads
            ' in its place.
            Assert.False(Box.HasPicture)
            Assert.True(Until(Function() Box.HasPicture, 5000))
            Assert.False(Box.Refused)
            ' The song's picture is taken from cover.jpg in its folder, not from the song, so the
            ' provider is asked for only two paths.
            Assert.Equal({Photo, Cover}, Asked.ToArray())

            Box.Clear()
            Assert.Equal("", Box.Source)
            Assert.False(Box.HasPicture)

            ' The text still coming for a file cleared meanwhile is dropped.
            Box.Present(Notes)
            Box.Clear()
            ' The result is ignored: the wait only gives any pending text time to arrive.
            Until(Function() Box.Showing <> "", 500)
            Assert.Equal("", Box.Showing)
        End Using
    End Sub

    <Fact>
    Sub PreviewBoxShowsUnavailableWhenRefusedOrNoPicture()
        Dim Dir = Scratch()
        Dim Song = Wav(Path.Combine(Dir, "No Cover", "01 - Song.wav"))
        Dim Asked As New List(Of String)
        Dim Box As New PreviewBox With {
            .Previewable = Function(P) Not P.EndsWith(".secret"),
            .Pictures = Function(P, Edge)
                            SyncLock Asked
                                Asked.Add(P)
                            End SyncLock
                            Return Nothing
                        End Function}
        Using Shown(Box)
            ' A music file in a folder with no cover asks for the file itself; no picture comes back.
            Box.Present(Song)
            Assert.False(Box.Refused)
            ' The song's folder has no cover, so its own file is asked for; Nothing comes back,
            ' and only then is the box marked refused.
            Assert.True(Until(Function() Box.Refused, 5000))
            Assert.Equal({Song}, Asked.ToArray())

            Box.Present(Path.Combine(Dir, "plans.secret"))
            ' A path that is not previewable is refused straight away, without asking the
            ' provider.
            Assert.True(Box.Refused)
            ' Waits 300 ms with events pumped to show that no late call reaches Pictures.
            Until(Function() False, 300)
            Assert.Equal(1, Asked.Count)

            ' With no provider the shell's thumbnail is asked for; here there is none.
            Box.Pictures = Nothing
            Box.Present(Song)
            Assert.True(Until(Function() Box.Refused, 5000))
            Assert.False(Box.HasPicture)
        End Using
    End Sub

End Class
