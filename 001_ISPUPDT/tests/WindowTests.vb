Public Class WindowTests
    <Fact>
    Public Sub WindowOpensAndLoadRuns()
        Using w As New UpdaterWindow()
            Assert.True(w.Form.Visible)
            Assert.Equal("", w.Form.lblIndicator.Text)
            Assert.Equal(1024 * 1024 + 1, MOTdat.Length)
            Assert.Equal("I.S.P-320 Updater", w.Form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesKOnlyOff()
        Using w As New UpdaterWindow()
            w.PressKeys(Keys.K Or Keys.Control Or Keys.Shift)
            Assert.Equal({"password"}, w.Seen)
            Assert.False(w.KOnly)
            Assert.Equal("I.S.P-320 Updater", w.Form.Text)
        End Using
    End Sub
End Class
