''' <summary>
''' Serializable TX03 settings with two check flags, an endian flag and a 25-byte Id array. New and
''' IdInit set Id(0) through Id(23) to &amp;HFF, leaving Id(24) untouched, so it is zero after New.
''' </summary>
<Serializable()> _
Public Class TX03Class
    Inherits ConfigBase
    Implements IIdInit

#Region "プロパティ"
    Public Id(0 To 24) As Byte      'IDコード
    Public TXChkBox As Boolean
    Public TXZChkBox As Boolean
    Public Endian As Boolean        'エンディアン
#End Region

#Region " sub "
    Public Sub New()
        Dim Cnt As Integer
        For Cnt = 0 To 23
            Id(Cnt) = &HFF
        Next Cnt

        TXChkBox = False
        TXZChkBox = False
        Endian = False
    End Sub

    Public Sub IdInit() Implements IIdInit.IdInit
        Dim Cnt As Integer
        For Cnt = 0 To 23
            Me.Id(Cnt) = &HFF
        Next Cnt
    End Sub
#End Region
End Class
