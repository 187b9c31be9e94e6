Imports System.Threading

Public Class WindowTests
    <Fact>
    Public Sub SecondCopyStopsAtItsMessage()
        Dim held As New ManualResetEvent(False), done As New ManualResetEvent(False)
        Dim holder As New Thread(Sub()
                                     ' A named mutex belongs to the thread that owns it, and only
                                     ' that thread may release it, so a separate thread takes it,
                                     ' holds it until done is set, and releases it itself.
                                     Using other As New Mutex(True, "IspUpdater")
                                         held.Set()
                                         done.WaitOne()
                                         other.ReleaseMutex()
                                     End Using
                                 End Sub)
        holder.Start()
        held.WaitOne()
        Dim seen As New List(Of String)
        Using answerer As New Windows.Forms.Timer With {.Interval = 20}
            AddHandler answerer.Tick, Sub()
                                          For Each shown As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.Visible).ToArray()
                                              seen.Add(shown.Text)
                                              shown.Close()
                                          Next
                                      End Sub
            answerer.Start()
            ' Main runs on this thread; its message loop dispatches the timer ticks that record
            ' and close whatever window it shows, so Main returns.
            ISPUPDT.Main.Main()
        End Using
        done.Set()
        holder.Join()
        ' Seeing only the ERROR window shows that a second copy stops at its message and never
        ' opens the main window.
        Assert.Equal({"ERROR"}, seen)
    End Sub

    <Fact>
    Public Sub WindowOpensAndLoadRuns()
        Using w As New UpdaterWindow()
            Assert.True(w.Form.Visible)
            Assert.Equal("", w.Form.lblIndicator.Text)
            ' After Load, MOTdat holds 1024 * 1024 + 1 elements.
            Assert.Equal(1024 * 1024 + 1, MOTdat.Length)
            Assert.Equal("I.S.P-320 Updater", w.Form.Text)
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordLeavesKOnlyOff()
        Using w As New UpdaterWindow()
            ' Ctrl+Shift+K brings up the password dialog. The answerer types a guess and presses
            ' OK, which frmPassWord always turns into a refusal, so KOnly and the title stay
            ' unchanged.
            w.PressKeys(Keys.K Or Keys.Control Or Keys.Shift)
            Assert.Equal({"password"}, w.Seen)
            Assert.False(w.KOnly)
            Assert.Equal("I.S.P-320 Updater", w.Form.Text)
        End Using
    End Sub
End Class
