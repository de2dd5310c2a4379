''' <summary>
''' Tests the full-screen Stage window through Clicked, a subclass that calls its protected key and
''' double-click handlers directly. Staged builds a Stage over a shown form with a picture, a hosted
''' panel at the top and a 40-pixel bar floated at the bottom, then shows and activates it. The
''' tests check the Stage's bounds and the bar's place, which keys it handles, how it closes, and
''' the bar hiding when the cursor stays still.
''' </summary>
Public Class StageTests

    ''' <summary>A Stage a test can press keys on and double-click.</summary>
    Private Class Clicked : Inherits Stage
        Sub New(ByVal Over As Control)
            MyBase.New(Over)
        End Sub
        Function Pressed(ByVal Key As Keys) As Boolean
            Dim E As New KeyEventArgs(Key)
            ' Calls the handler directly, so the result tells only whether Stage set Handled, not
            ' whether the key reached any control.
            OnKeyDown(E)
            Return E.Handled
        End Function
        Sub DoubleClicked()
            OnMouseDoubleClick(New MouseEventArgs(MouseButtons.Left, 2, 10, 10, 0))
        End Sub
    End Class

    ''' <summary>Shows a Stage over a shown form with a picture, a hosted part and a floated bar.</summary>
    Private Shared Function Staged(ByVal Over As Form, ByRef Bar As Panel) As Clicked
        Dim S As New Clicked(Over) With {.Picture = New Bitmap(40, 30)}
        S.Host(New Panel With {.Dock = DockStyle.Top, .Height = 20})
        Bar = New Panel With {.Height = 40, .Dock = DockStyle.Bottom}
        S.Float(Bar)
        S.Show(Over)
        S.Activate()
        Application.DoEvents()
        Return S
    End Function

    <Fact>
    Sub F11AndDoubleClickCloseAndPageKeysSkip()
        Using Over As Form = Shown(New Label)
            Dim Bar As Panel = Nothing
            Dim S As Clicked = Staged(Over, Bar)
            ' The Stage covers the whole screen of the form it is shown over.
            Assert.Equal(Screen.FromControl(Over).Bounds, S.Bounds)
            ' The floated bar keeps its height of 40 and lies along the bottom of the Stage's
            ' client area, across its full width.
            Assert.Equal(New Rectangle(0, S.ClientSize.Height - 40, S.ClientSize.Width, 40), Bar.Bounds)
            Dim Skips As New List(Of Boolean)
            AddHandler S.Skipped, Sub(Forward As Boolean) Skips.Add(Forward)
            Assert.True(S.Pressed(Keys.PageDown))
            Assert.True(S.Pressed(Keys.PageUp))
            ' PageDown skips forward and PageUp skips back, in that order.
            Assert.Equal({True, False}, Skips)
            Assert.True(S.Pressed(Keys.Escape))   ' Escape and Space are left to the polled keys.
            Assert.True(S.Pressed(Keys.Space))
            Assert.False(S.Pressed(Keys.A))
            Assert.True(S.Visible)
            ' F11 closes the Stage. Disposal may come only after events are pumped, so the test
            ' polls for it.
            S.Pressed(Keys.F11)
            Assert.True(Until(Function() S.IsDisposed, 2000))
            ' A fresh Stage is needed, since the first one has been disposed.
            S = Staged(Over, Bar)
            S.DoubleClicked()
            Assert.True(Until(Function() S.IsDisposed, 2000))
        End Using
    End Sub

    <Fact>
    Sub AStillSpellHidesTheBarAndAMoveShowsIt()
        Dim Thrown As New List(Of Exception)
        ' Exceptions raised in UI event handlers go to this handler instead of ending the run, so
        ' the test can assert afterwards that none were thrown.
        Dim Caught As Threading.ThreadExceptionEventHandler = Sub(o, e) Thrown.Add(e.Exception)
        AddHandler Application.ThreadException, Caught
        Try
            Using Over As Form = Shown(New Label)
                Dim Bar As Panel = Nothing
                Dim S As Clicked = Staged(Over, Bar)
                ' Moves the real cursor. The bar has to stay visible for at least 4 seconds of
                ' stillness and then hide within 3 more.
                Cursor.Position = New Point(S.Width \ 2, S.Height \ 3)   ' Over the picture.
                Assert.False(Until(Function() Not Bar.Visible, 4000))
                Assert.True(Until(Function() Not Bar.Visible, 3000))
                ' Any move brings the bar back within a second.
                Cursor.Position = New Point(S.Width \ 3, S.Height \ 3)
                Assert.True(Until(Function() Bar.Visible, 1000))
                S.Close()
            End Using
            Assert.Empty(Thrown)   ' user32's missing keys stay inside Escaping's Tick.
        Finally
            RemoveHandler Application.ThreadException, Caught
        End Try
    End Sub

End Class
