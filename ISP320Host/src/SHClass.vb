''' <summary>
''' Serializable SH device settings holding four independent option flags, all False after
''' construction, with no behaviour beyond ConfigBase and these fields.
''' </summary>
<Serializable()> _
Public Class SHClass
    Inherits ConfigBase

#Region " プロパティ "

    Public Option2_0_chk As Boolean     'シングルプロへフラグ
    Public Option2_1_chk As Boolean     'シングルプロへフラグ
    Public Option2_2_chk As Boolean     'SH-2/3系シリアル通信
    Public Option2_3_chk As Boolean     'シンクロナスのLSIのセルフプログミングへ移行
#End Region

#Region " sub "

    Public Sub New()
        Option2_0_chk = False
        Option2_1_chk = False
        Option2_2_chk = False
        Option2_3_chk = False

    End Sub

#End Region
End Class
