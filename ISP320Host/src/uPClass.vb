''' <summary>
''' Serializable uP device settings. It holds check flags for wide-voltage mode, security,
''' individual erase, program, read and BBCR restrictions, and security bits 5 to 7. BootBlockEnd,
''' FSWStart and FSWEnd are integers, while the reset vector, security ID and option bytes are
''' strings. New clears all of them; IdInit clears only TxtSecuIDUP, leaving every other setting as
''' it was.
''' </summary>
<Serializable()> _
Public Class uPClass
    Inherits ConfigBase
    Implements IIdInit

#Region "プロパティ"
    Public WideVoltageModeChk As Boolean
    Public SecuritySettingChk As Boolean
    Public DisableChipEraseChk As Boolean
    Public DisableBlockEraseChk As Boolean
    Public DisableProgramChk As Boolean
    Public ReadChk As Boolean
    Public DisableBBCRChk As Boolean
    Public SecuBit5Chk As Boolean
    Public SecuBit6Chk As Boolean
    Public SecuBit7Chk As Boolean
    Public BootBlockEnd As Integer
    Public FSWStart As Integer
    Public FSWEnd As Integer
    Public ResetVector As String
    Public TxtSecuIDUP As String
    Public TxtOptionBytesUP As String
#End Region

#Region " sub "
    Public Sub New()
        WideVoltageModeChk = False
        SecuritySettingChk = False
        DisableChipEraseChk = False
        DisableBlockEraseChk = False
        DisableProgramChk = False
        ReadChk = False
        DisableBBCRChk = False
        SecuBit5Chk = False
        SecuBit6Chk = False
        SecuBit7Chk = False
        BootBlockEnd = 0
        FSWStart = 0
        FSWEnd = 0
        ResetVector = ""
        TxtSecuIDUP = ""
        TxtOptionBytesUP = ""
    End Sub

    Public Sub IdInit() Implements IIdInit.IdInit
        TxtSecuIDUP = ""
    End Sub
#End Region
End Class
