' Serializable settings for the RA and RXv2 device families, each holding a 16-byte Id that starts
' as all &HFF plus a config check flag and file name. IdInit restores the Id to that state, and
' only RA offers an Id validity check.
#Region "RAマイコンクラス"
<Serializable()> _
Public Class RAClass
    Inherits ConfigBase
    Implements IIdInit

    Public Id(0 To 15) As Byte      'IDコード
    Public ConfChk As Boolean
    Public ConfFileName As String

    ''' <summary>
    ''' Compared position by position against Id in IsALeRASE, so it must keep at least 16 entries.
    ''' </summary>
    Public Shared ReadOnly ALeRASE As New List(Of Byte)(New Byte() {65, 76, 101, 82, 65, 83, 69, 255, 255, 255, 255, 255, 255, 255, 255, 255})

    ''' <summary>
    ''' Accepts an Id equal to ALeRASE byte for byte; otherwise the top bit of Id(0) decides, so the
    ''' default all-&amp;HFF Id passes while one starting with &amp;H7F fails.
    ''' </summary>
    Public Function IsValidID() As Boolean
        If IsALeRASE() Then
            Return True
        ElseIf (Id(0) And &H80) = 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function IsALeRASE() As Boolean
        Dim Cnt As Integer
        For Cnt = 0 To 15
            If Id(Cnt) <> ALeRASE(Cnt) Then
                Return False
            End If
        Next Cnt
        Return True
    End Function

    Public Sub New()
        Dim Cnt As Integer
        For Cnt = 0 To 15
            Id(Cnt) = &HFF
        Next Cnt

        ConfChk = False
        ConfFileName = ""
    End Sub

    ''' <summary>
    ''' Leaves ConfChk and ConfFileName untouched, unlike New.
    ''' </summary>
    Public Sub IdInit() Implements IIdInit.IdInit
        Dim Cnt As Integer
        For Cnt = 0 To 15
            Me.Id(Cnt) = &HFF
        Next Cnt
    End Sub
End Class
#End Region

#Region "RXv2マイコンクラス"
<Serializable()> _
Public Class RXv2Class
    Inherits ConfigBase
    Implements IIdInit

    Public Id(0 To 15) As Byte      'IDコード
    Public ConfChk As Boolean
    Public ConfFileName As String
    Public Endian As Boolean        'エンディアン
    Public LockBit As Boolean

    Public Sub New()
        Dim Cnt As Integer
        For Cnt = 0 To 15
            Id(Cnt) = &HFF
        Next Cnt

        ConfChk = False
        ConfFileName = ""
        Endian = False
        LockBit = False
    End Sub

    Public Sub IdInit() Implements IIdInit.IdInit
        Dim Cnt As Integer
        For Cnt = 0 To 15
            Me.Id(Cnt) = &HFF
        Next Cnt
    End Sub
End Class
#End Region
