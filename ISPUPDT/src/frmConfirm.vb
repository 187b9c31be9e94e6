Imports System.IO

''' <summary>
''' Shows what is about to be written: the version and revision read from the device, the MOT
''' file, and the RPD file unless KOnly. OK goes on to the update, Cancel stops it.
''' </summary>
Friend Class frmConfirm
    Inherits System.Windows.Forms.Form

    Private ReadOnly KOnly As Boolean
    Private lblMessage As New Label()
    Private lblFiles As New Label()
    Private btnOK As New Button()
    Private btnCancel As New Button()

    ''' <summary>
    ''' ConfirmUpgrade asks before writing. ShowVer says that it shows the versions.
    ''' </summary>
    Public Property Mode As enMode = enMode.ConfirmUpgrade

    Public Sub New(ByVal KOnly As Boolean)
        Me.KOnly = KOnly
        lblMessage.Name = "lblMessage"
        lblMessage.SetBounds(12, 9, 360, 20)
        lblFiles.Name = "lblFiles"
        lblFiles.SetBounds(12, 34, 360, 80)
        btnOK.Name = "btnOK"
        btnOK.Text = "OK"
        btnOK.DialogResult = DialogResult.OK
        btnOK.SetBounds(216, 122, 75, 25)
        btnCancel.Name = "btnCancel"
        btnCancel.Text = "Cancel"
        btnCancel.DialogResult = DialogResult.Cancel
        btnCancel.SetBounds(297, 122, 75, 25)
        Me.Controls.AddRange(New Control() {lblMessage, lblFiles, btnOK, btnCancel})
        Me.AcceptButton = btnOK
        Me.CancelButton = btnCancel
        Me.ClientSize = New System.Drawing.Size(384, 159)
        Me.FormBorderStyle = FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.CenterParent
        Me.Text = "Confirm"
    End Sub

    Private Sub frmConfirm_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        If Mode = enMode.ShowVer Then
            lblMessage.Text = "Versions of the device and of the update files. OK starts the update."
        Else
            lblMessage.Text = "The following will be written. Start the update?"
        End If
        Dim text As String = "Version: " & up_ISP_nowVer.Split(ChrW(0))(0) & vbCrLf & _
                             "Revision: " & up_ISP_nowRev.Split(ChrW(0))(0) & vbCrLf & _
                             "MOT: " & Path.GetFileName(FileNameMOT)
        If Not KOnly Then
            text &= vbCrLf & "RPD: " & Path.GetFileName(FileNameFPGA)
        End If
        lblFiles.Text = text
    End Sub
End Class
