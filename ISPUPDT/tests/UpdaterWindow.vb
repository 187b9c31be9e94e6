Imports System.IO
Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Opens the updater's window over a Firm320 folder of its own, and answers the dialogs it
''' opens from a timer on the window's thread, keeping what they said.
''' </summary>
Friend Class UpdaterWindow
    Implements IDisposable

    Public ReadOnly Form As New frmUpDate320()
    Public ReadOnly Firm320 As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Device As String = Path.Combine(Firm320, "device")
    ''' <summary>Texts of the dialogs seen, in order.</summary>
    Public ReadOnly Seen As New List(Of String)
    Public ConfirmAnswer As DialogResult = DialogResult.OK
    ''' <summary>Unplugs the stand-in device when the confirmation is answered.</summary>
    Public UnplugOnConfirm As Boolean
    ''' <summary>
    ''' A Windows Forms timer ticks on the window's thread, and a modal dialog's message loop keeps
    ''' dispatching those ticks, so Answer runs while PerformClick is blocked inside ShowDialog.
    ''' </summary>
    Private WithEvents Answerer As New Timer With {.Interval = 20}

    Public Sub New()
        Directory.CreateDirectory(Device)
        ' Environment variables are process-wide, so they are reset here to keep a previous test's
        ' absent device or revision from carrying over. The assembly attribute above keeps tests
        ' from running at the same time.
        Environment.SetEnvironmentVariable("ISP_STUB_OUT", Device)
        Environment.SetEnvironmentVariable("ISP_STUB_ABSENT", Nothing)
        Environment.SetEnvironmentVariable("ISP_STUB_REVISION", Nothing)
        ' This is set before Show, so the window's Load already sees the temporary folder.
        PathLocal320 = Firm320
        Answerer.Start()
        Form.Show()
    End Sub

    Public Sub AddFile(ByVal name As String, ByVal bytes As Byte())
        File.WriteAllBytes(Path.Combine(Firm320, name), bytes)
    End Sub

    ''' <summary>What the stand-in device wrote out of what it was sent, or Nothing.</summary>
    Public Function DeviceFile(ByVal name As String) As Byte()
        Dim file As String = Path.Combine(Device, name)
        Return If(IO.File.Exists(file), IO.File.ReadAllBytes(file), Nothing)
    End Function

    Public Sub PressKeys(ByVal keys As Keys)
        ' OnKeyDown is protected, so reflection calls it to raise the form's KeyDown as if the
        ' keys had been pressed.
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance) _
            .Invoke(Form, New Object() {New KeyEventArgs(keys)})
    End Sub

    Public Property KOnly As Boolean
        Get
            Return CBool(GetType(frmUpDate320).GetField("KOnly", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form))
        End Get
        Set(value As Boolean)
            GetType(frmUpDate320).GetMethod("enableKonly", BindingFlags.NonPublic Or BindingFlags.Instance) _
                .Invoke(Form, New Object() {value})
        End Set
    End Property

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        ' ToArray takes a snapshot first, because answering a dialog closes it and changes
        ' OpenForms during the loop.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If dialog Is Form OrElse Not dialog.Visible Then Continue For
            Select Case dialog.GetType().Name
                Case "frmConfirm"
                    Seen.Add(dialog.Controls("lblMessage").Text & vbLf & dialog.Controls("lblFiles").Text)
                    dialog.DialogResult = ConfirmAnswer
                    If UnplugOnConfirm Then Environment.SetEnvironmentVariable("ISP_STUB_ABSENT", "1")
                Case "frmPassWord"
                    Seen.Add("password")
                    dialog.Controls("txtPassWord").Text = "guess"
                    CType(dialog.Controls("btnOK"), Button).PerformClick()
                Case Else
                    ' Any other visible dialog must have a private msgbox_text field, whose text
                    ' is recorded before the dialog is closed with OK.
                    Seen.Add(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
                    dialog.DialogResult = DialogResult.OK
            End Select
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is disposed first so no tick answers anything while the window closes; the
        ' folder is deleted last, after nothing uses it.
        Answerer.Dispose()
        Form.Close()
        Directory.Delete(Firm320, True)
    End Sub
End Class
