''' <summary>
''' The host's main form, reduced to the settings that this part reads.
''' </summary>
Public Class frmMain
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' The one main form, set when it is created.
    ''' </summary>
    Public Shared MainForm As frmMain

    Public SPIFlashConfig As New SPIFlashClass()
    Public RXConfig As New RXClass()

    Public Sub New()
        MainForm = Me
    End Sub

    ''' <summary>
    ''' RXのセキュリティ設定 0:OFF 1:ON
    ''' </summary>
    Public Shared Function getRXSecuritySetting() As Integer
        Return If(MainForm.RXConfig.SecurityChk, 1, 0)
    End Function
End Class
