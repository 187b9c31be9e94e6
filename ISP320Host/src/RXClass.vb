Imports System.Xml.Serialization

''' <summary>
''' RXマイコン クラス
''' 
''' <remarks>RXの ID IDコード変換</remarks>
''' </summary>
<Serializable()> _
Public Class RXClass
    Inherits ConfigBase
    Implements IIdInit

#Region "プロパティ"
    ''' <summary>
    ''' 16-byte ID code, set to &amp;HFF by default.
    ''' </summary>
    Public ID(0 To 15) As Byte      'IDコード
    Public Endian As Boolean        'エンディアン
    Public SecurityChk As Boolean   'セキュリティ
    ''' <summary>
    ''' These are indexes into the boot area choices, not addresses. Both default to 0.
    ''' </summary>
    Public FSWStartIndex As Integer     'ユーザブートエリア設定 空間開始インデックス
    Public FSWEndIndex As Integer      'ユーザブートエリア設定 空間終了インデックス
    Public FSWProtect As Boolean    'エリアプロテクト



#End Region

#Region " sub "
    ''' <summary>
    ''' ユーザブートエリア設定 クラスコンストラクタ
    ''' </summary>
    Public Sub New()
        Dim Cnt As Integer
        For Cnt = 0 To 15
            ID(Cnt) = &HFF
        Next Cnt

        Endian = False '1 ビッグ
        '0 リトル
        SecurityChk = False


        FSWStartIndex = 0
        FSWEndIndex = 0
        FSWProtect = False




    End Sub

    ''' <summary>
    ''' Resets only the ID bytes. Endian, security and boot area settings keep their values.
    ''' </summary>
    Public Sub IdInit() Implements IIdInit.IdInit
        Dim Cnt As Integer
        For Cnt = 0 To 15
            Me.ID(Cnt) = &HFF
        Next Cnt
    End Sub
#End Region
End Class
