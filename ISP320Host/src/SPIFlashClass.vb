' Holds serializable SPI flash settings as three nested objects for the status register, the NVCR
' and ASP. Each maps between form-friendly values and raw register bits that SPIFlashPageClass
' later copies into the transmit buffer. The shared GetPageNumber checks a page-list string such
' as "1,3-5" against a maximum. ASP password setters also write into the global gbID, so they
' depend on gbID being allocated first. New calls Reload, which raises RecieveEnd with empty event
' arguments.
Imports System.Text
Imports System.Xml.Serialization

<Serializable()> _
Public Class SPIFlashClass : Implements IConfig

#Region "プロパティ"
    Public Property StatusRegister As New StatusRegisterClass()
    ''' <summary>
    ''' NVCR
    ''' </summary>
    Public Property NVCR As New NVCRClass()
    ''' <summary>
    ''' ASP
    ''' </summary>
    Public Property ASP As New ASPClass()


    ''' <summary>
    ''' Page idxからページ番号を取得
    ''' </summary>
    Friend Shared Function GetPageNumber(text As String, max As Integer) As String

        ' Returns the text unchanged when valid and "0" otherwise. Valid means it starts and ends
        ' with a digit, uses only digits, commas and hyphens, and never has two separators in a
        ' row; every range a-b must also have a < b, and no number may exceed max. With max 10,
        ' "1,3-5" passes while "5-3", "1,,2" and "2-12" give "0".
        If text.Length = 0 Then
            Return "0"
        End If

        If IsNumeric(text.Substring(0, 1)) = False Then
            Return "0"
        End If
        If IsNumeric(text.Substring(text.Length - 1, 1)) = False Then
            Return "0"
        End If

        For cnt = 0 To text.Length - 1
            Dim VarAt As Char = text.Substring(cnt, 1)
            If (Not ((VarAt >= "0"c) AndAlso (VarAt <= "9"c))) Then
                If VarAt <> ","c AndAlso VarAt <> "-" Then
                    Return "0"
                End If
            End If
            If cnt < text.Length - 1 Then
                If IsNumeric(text.Substring(cnt, 1)) = False Then
                    If IsNumeric(text.Substring(cnt + 1, 1)) = False Then
                        Return "0"
                    End If
                End If
            End If
        Next

        Dim PageNumberList As New List(Of String)
        Dim PageMinusList As New List(Of String)
        Dim PageMinusNumberList As New List(Of String)

        PageNumberList.AddRange(Split(text, ","))
        For Each minus As String In PageNumberList
            If minus.Contains("-") Then
                Dim PageMinusNumber As New List(Of String)
                PageMinusNumber.AddRange(Split(minus, "-"))
                ' A piece like "1-2-3" splits into three numbers and is rejected; CInt throws on
                ' numbers too large for Integer.
                If PageMinusNumber.Count > 2 Then
                    Return "0"
                ElseIf CInt(PageMinusNumber(0)) >= CInt(PageMinusNumber(1)) Then
                    Return "0"
                End If
                PageMinusList.Add(minus)
                PageMinusNumberList.AddRange(PageMinusNumber)
            End If
        Next

        ' Ranges are replaced by their two endpoints; since start < end was checked, testing the
        ' endpoints against max covers every page in the range.
        For Each minus As String In PageMinusList
            PageNumberList.Remove(minus)
        Next
        PageNumberList.AddRange(PageMinusNumberList)

        ' Each single page and range end is converted to Integer implicitly.
        For Each numChk As Integer In PageNumberList
            If numChk > max Then
                Return "0"
            End If
        Next

        Return text

    End Function

    Friend Event RecieveEnd(ByVal sender As Object, ByVal e As ReloadConfigurationEventArgs)

    Public Sub New()
        Reload()
    End Sub

    ''' <summary>
    ''' Raises RecieveEnd with arguments that carry no data.
    ''' </summary>
    Public Sub Reload() Implements IConfig.Reload

        Dim e = New ReloadConfigurationEventArgs()
        RaiseEvent RecieveEnd(Me, e)

    End Sub

    <Serializable()> _
    Public Class StatusRegisterClass

        Public Enabled As Boolean
        ''' <summary>
        ''' 0=0:コマンドによる書き換え可 1=書き換え禁止
        ''' </summary>
        Public SRWD As Boolean

        ''' <summary>
        ''' Packs the fields into the register byte: SRWD bit 7, BP3 bit 6, TopBottom bit 5, BP2 bit
        ''' 4, BP1 bit 3 and BP0 bit 2, with bits 1 and 0 always clear. BPLength gates the BP bits,
        ''' so with SRWD set, BPLength 3 and BP(0) to BP(2) all True the value is &amp;H9C. The
        ''' setter forces BP bits beyond BPLength to False.
        ''' </summary>
        Public Property StatusRegister As Byte
            Get
                Return (If(SRWD, &H80, 0) Or
                        If(BPLength >= 4, If(BP(3), &H40, 0), 0) Or
                        If(TopBottom, &H20, 0) Or
                        If(BPLength >= 3, If(BP(2), &H10, 0), 0) Or
                        If(BPLength >= 2, If(BP(1), &H8, 0), 0) Or
                        If(BPLength >= 1, If(BP(0), &H4, 0), 0))
            End Get
            Set(value As Byte)
                SRWD = (value And &H80) <> 0
                TopBottom = (value And &H20) <> 0
                BP(3) = (If(BPLength >= 4, (value And &H40) <> 0, False))
                BP(2) = (If(BPLength >= 3, (value And &H10) <> 0, False))
                BP(1) = (If(BPLength >= 2, (value And &H8) <> 0, False))
                BP(0) = (If(BPLength >= 1, (value And &H4) <> 0, False))
            End Set
        End Property

        Public TopBottom As Boolean
        ''' <summary>
        ''' 4=BP3, 3=BP2, 2=BP1, 1=BP0
        ''' </summary>
        Public BP(0 To 3) As Boolean
        ''' <summary>
        ''' Not set in New, so it stays 0 and all BP bits read and write as 0 until it is assigned.
        ''' </summary>
        Public BPLength As Integer
        Public Sub New()
            Enabled = False
            SRWD = False
            TopBottom = False
            BP(3) = False
            BP(2) = False
            BP(1) = False
            BP(0) = False
        End Sub

    End Class
    <Serializable()> _
    Public Class NVCRClass

        Public Enabled As Boolean
        ''' <summary>
        ''' Defaults match what the NVCR setter decodes from &amp;HFFFF: DummyClock 15, XIP
        ''' disabled, ODS 30 ohms, DTR and ResetHold True.
        ''' </summary>
        Public DummyClock As Integer = 15
        ''' <summary>
        ''' 0=Normal XIP 1=XIP(DO) 2=XIP(DIO) 3=XIP(QO) 4=XIP(QIO)
        ''' </summary>
        Private _XIP As XIPEnum = XIPEnum.DISABLED
        ''' <summary>
        ''' 0=90ohms, 1=45ohms 2=20ohms 3=30ohms
        ''' </summary>
        Private _ODS As ODSEnum = ODSEnum._30OHMS
        Public DTR As Boolean = True
        Public ResetHold As Boolean = True

        Public Enum XIPEnum
            XIP         '(000) Normal XIP
            XIPDO       '(001) XIP(DO)
            XIPDIO      '(010) XIP(DIO)
            XIPQO       '(011) XIP(QO)
            XIPQIO      '(100) XIP(QIO)
            DISABLED = 7    '(111) Disabled
        End Enum
        Public Enum ODSEnum
            _90OHMS = 1   '(&H01)
            _45OHMS = 3   '(&H03)
            _20OHMS = 5   '(&H05)
            _30OHMS = 7   '(&H07)
        End Enum

        ''' <summary>
        ''' The getter returns 255 whatever the fields hold, so the transmit buffer gets &amp;H00
        ''' then &amp;HFF. The setter splits a 16-bit value into DummyClock (bits 15-12), XIP
        ''' (11-9), ODS (8-6), DTR (bit 5) and ResetHold (bit 4), ignoring bits 3-0.
        ''' </summary>
        Public Property NVCR As UInt16
            Get
                Return 255
            End Get
            Set(value As UInt16)
                DummyClock = (value >> 12) And &HF
                _XIP = (value And &HE00) >> 9
                _ODS = (value >> 6) And &H7
                DTR = ((value >> 5) And &H1)
                ResetHold = ((value >> 4) And &H1)
            End Set
        End Property
        ''' <summary>
        ''' Maps the enum to form indices 0 to 5; raw codes 5 or 6 from the NVCR setter read as 5,
        ''' and writing 5 back stores DISABLED (7).
        ''' </summary>
        Public Property XIP As Integer
            Get
                Select Case _XIP
                    Case XIPEnum.XIP : Return 0
                    Case XIPEnum.XIPDO : Return 1
                    Case XIPEnum.XIPDIO : Return 2
                    Case XIPEnum.XIPQO : Return 3
                    Case XIPEnum.XIPQIO : Return 4
                    Case Else : Return 5
                End Select
            End Get
            Set(value As Integer)
                Select Case value
                    Case 0 : _XIP = XIPEnum.XIP
                    Case 1 : _XIP = XIPEnum.XIPDO
                    Case 2 : _XIP = XIPEnum.XIPDIO
                    Case 3 : _XIP = XIPEnum.XIPQO
                    Case 4 : _XIP = XIPEnum.XIPQIO
                    Case 5 : _XIP = XIPEnum.DISABLED
                    Case Else : _XIP = XIPEnum.DISABLED
                End Select
            End Set
        End Property
        ''' <summary>
        ''' Maps ODSEnum to indices 0 to 3. A raw code the NVCR setter decoded outside the enum,
        ''' such as 0, matches no Case, and the getter then returns Integer's default 0, the 90 ohm
        ''' index.
        ''' </summary>
        Public Property ODS As Integer
            Get
                Select Case _ODS
                    Case ODSEnum._90OHMS : Return 0
                    Case ODSEnum._45OHMS : Return 1
                    Case ODSEnum._20OHMS : Return 2
                    Case ODSEnum._30OHMS : Return 3
                End Select
            End Get
            Set(value As Integer)
                Select Case value
                    Case 0 : _ODS = ODSEnum._90OHMS
                    Case 1 : _ODS = ODSEnum._45OHMS
                    Case 2 : _ODS = ODSEnum._20OHMS
                    Case 3 : _ODS = ODSEnum._30OHMS
                    Case Else : _ODS = ODSEnum._30OHMS
                End Select
            End Set
        End Property
        Public Sub New()
        End Sub
    End Class
    <Serializable()> _
    Public Class ASPClass : Implements IIdInit
        Public SPSREnabled As Boolean
        ''' <summary>
        ''' 0xFB = パスワードによる保護 0xFD= セクタ保護
        ''' </summary>
        Friend _SPSR As SPSREnum = SPSREnum.PasswordProtection
        Public LockPassEnabled As Boolean
        Public _LockPassword(0 To 7) As Byte
        Public _UnlockPassword(0 To 7) As Byte
        Public NVLBEnabled As Boolean
        Friend _NVLB(0 To 15) As Byte

        ''' <summary>
        ''' Exposes index 0 or 1 for the raw codes &amp;HFB and &amp;HFD; any other value falls back
        ''' to password protection.
        ''' </summary>
        Public Property SPSR As Integer
            Get
                Select Case _SPSR
                    Case SPSREnum.PasswordProtection : Return 0
                    Case SPSREnum.SectorProtection : Return 1
                    Case Else : Return 0
                End Select
            End Get
            Set(value As Integer)
                Select Case value
                    Case 0 : _SPSR = SPSREnum.PasswordProtection
                    Case 1 : _SPSR = SPSREnum.SectorProtection
                    Case Else : _SPSR = SPSREnum.PasswordProtection
                End Select
            End Set
        End Property

        Public Enum SPSREnum
            PasswordProtection = &HFB
            SectorProtection = &HFD
        End Enum

        ''' <summary>
        ''' プロテクトかけるためのパスワード
        ''' </summary>
        Friend Property LockPassword As String
            Get
                ' バイト配列を文字列に変換
                Dim sb = New StringBuilder()
                For i = 0 To UBound(_LockPassword)
                    sb.Append(_LockPassword(i).ToString("X2"))
                Next
                Return sb.ToString()
            End Get
            Set(value As String)
                ' Does nothing, not even updating _LockPassword, while gbID is Nothing. Otherwise
                ' the text is padded or cut to 16 characters and each two-character pair is read
                ' as hex, with non-hex pairs becoming &HFF, so "12AB" gives 12 AB FF FF FF FF FF
                ' FF. The bytes then go to gbID(8) to gbID(15), which needs gbID to hold at least
                ' 16 bytes.
                If gbID IsNot Nothing Then
                    '文字列 前の‘&H’をチェック
                    Dim strID As String = (value & "                ").Substring(0, 16)
                    Dim Cnt As Integer
                    For Cnt = 0 To 7
                        If IsNumeric("&H" & strID.Substring(Cnt * 2, 2)) = False Then
                            _LockPassword(Cnt) = &HFF
                        Else
                            _LockPassword(Cnt) = CByte("&H" & strID.Substring(Cnt * 2, 2))
                        End If
                    Next
                    _LockPassword.CopyTo(gbID, 8)
                End If
            End Set
        End Property
        Friend Property UnlockPassword As String
            Get
                ' バイト配列を文字列に変換
                Dim sb = New StringBuilder()
                For i = 0 To UBound(_LockPassword)
                    sb.Append(_UnlockPassword(i).ToString("X2"))
                Next
                Return sb.ToString()
            End Get
            Set(value As String)
                ' Same parsing as LockPassword, but the bytes go to gbID(0) to gbID(7).
                If gbID IsNot Nothing Then
                    '文字列 前の‘&H’をチェック
                    Dim strID As String = (value & "                ").Substring(0, 16)
                    Dim Cnt As Integer
                    For Cnt = 0 To 7
                        If IsNumeric("&H" & strID.Substring(Cnt * 2, 2)) = False Then
                            _UnlockPassword(Cnt) = &HFF
                        Else
                            _UnlockPassword(Cnt) = CByte("&H" & strID.Substring(Cnt * 2, 2))
                        End If
                    Next
                    _UnlockPassword.CopyTo(gbID, 0)
                End If
            End Set
        End Property

        ''' <summary>
        ''' Stored as the UTF-8 bytes of the text padded or cut to 16 characters, so "0" becomes one
        ''' '0' byte and fifteen spaces; characters outside ASCII make the array longer than 16. The
        ''' getter drops every space, including any typed inside the text.
        ''' </summary>
        Public Property NVLB As String
            Get
                Dim buff As String = System.Text.Encoding.UTF8.GetString(_NVLB)
                Return buff.Replace(" ", "")
            End Get
            Set(value As String)
                Dim buff As String = (value & "                ").Substring(0, 16)
                Me._NVLB = System.Text.Encoding.UTF8.GetBytes(buff)
            End Set
        End Property
        ''' <summary>
        ''' Runs the password setters, so gbID must already exist for the password arrays to leave
        ''' their all-zero initial state and for gbID to receive &amp;HFF.
        ''' </summary>
        Public Sub New()
            _SPSR = SPSREnum.PasswordProtection
            UnlockPassword = "FFFFFFFFFFFFFFFF"
            LockPassword = "FFFFFFFFFFFFFFFF"
            NVLB = "0"
        End Sub
        ''' <summary>
        ''' Resets both passwords and the lock flag only; SPSR, NVLB, SPSREnabled and NVLBEnabled
        ''' keep their values.
        ''' </summary>
        Public Sub IdInit() Implements IIdInit.IdInit
            UnlockPassword = "FFFFFFFFFFFFFFFF"
            LockPassword = "FFFFFFFFFFFFFFFF"
            LockPassEnabled = False
        End Sub


    End Class

    Friend Class ReloadConfigurationEventArgs
        Inherits System.EventArgs

    End Class

#End Region

End Class
