''' <summary>
''' Checks that a language is guessed from a subtitle file name, and that a name without one gives
''' an empty string.
''' </summary>
Public Class HelperTests

    <Fact>
    Sub LanguagesGuessesFromTheFileName()
        Assert.Equal(Languages.Named("ja"), Languages.Guess("Movie.jpn.srt"))
        Assert.Equal("", Languages.Guess("Movie.srt"))
    End Sub

End Class
