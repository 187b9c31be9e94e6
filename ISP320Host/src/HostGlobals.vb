''' <summary>
''' One CPU's record, as the host reads it from its CPU table.
''' </summary>
Public Structure CPUData
    Public PgmLen As Long
    Public Loop_Type As Byte
    Public Pwait_Type As Byte
    Public H8DF_block As Byte
    Public H8DF_G As Long
    Public BaudRate As String
    Public Ispkind As Byte
    Public MRomPattern As Byte
    Public dev_code0 As String
    Public dev_code1 As String
    Public dev_code2 As String
    Public dev_code3 As String
    Public mode As Integer
    Public hisuu As Integer
    Public teibai0 As Integer
    Public teibai1 As Integer
    Public start_adr As Long
    Public offsetDATA As Long
    Public Lock_flg As Byte
End Structure

''' <summary>
''' The selected CPU.
''' </summary>
Public Structure CPUInfo
    Public IndexCPU As Integer
End Structure

''' <summary>
''' The host's global state. The host program fills DAT, SplitBuff, infoCPU and the settings.
''' </summary>
Public Module HostGlobals
    Public gbTxbuf(256) As Byte     '送信データバッファ
    Public gbID(15) As Byte         'IDコード
    Public gbEndian As Byte
    Public gbRXFswAdrStart As Long
    Public gbRXFswAdrEnd As Long
    Public gSecuFlg As Boolean
    Public infoCPU As CPUInfo
    Public DAT() As CPUData
    ''' <summary>
    ''' Each CPU's comma-separated definition line, at the same index as DAT.
    ''' </summary>
    Public SplitBuff() As String

    ''' <summary>
    ''' Text to number: a "0x" prefix means hex, else decimal.
    ''' </summary>
    Public Function Convert0x(ByVal text As String) As Long
        If text.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then
            Return Convert.ToInt64(text.Substring(2), 16)
        End If
        Return CLng(text)
    End Function
End Module
