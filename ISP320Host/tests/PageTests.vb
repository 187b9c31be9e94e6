''' <summary>
''' Checks the bytes that RXPageClass and SPIFlashPageClass leave in gbTxbuf for a chosen CPU record
''' and chosen settings. Each test selects its record through SelectCPU and reads back a slice with
''' Page, so the expected arrays are laid out from the page's base index. All tests share one
''' frmMain, whose construction sets frmMain.MainForm, and they also share the global buffers, which
''' is why parallel runs are turned off for the assembly.
''' </summary>
Public Class PageTests
    Private Shared ReadOnly Main As New frmMain()

    ''' <summary>
    ''' Index 2 leaves DAT(0) and DAT(1) empty. Clearing gbTxbuf keeps bytes from an earlier test
    ''' out of the zero checks.
    ''' </summary>
    Private Shared Sub SelectCPU(ByVal record As CPUData, ByVal line As String)
        ReDim DAT(2)
        ReDim SplitBuff(2)
        DAT(2) = record
        SplitBuff(2) = line
        infoCPU.IndexCPU = 2
        Array.Clear(gbTxbuf, 0, gbTxbuf.Length)
    End Sub

    Private Shared Function RXRecord(ByVal baudRate As String) As CPUData
        Dim r As New CPUData()
        r.PgmLen = &H12345 : r.Loop_Type = 7 : r.Pwait_Type = 8 : r.H8DF_block = 9
        r.H8DF_G = &HA0B0C0D : r.BaudRate = baudRate : r.Ispkind = 60 : r.MRomPattern = 3
        r.dev_code0 = "0x1F" : r.dev_code1 = "32" : r.dev_code2 = "0XAB" : r.dev_code3 = "0"
        r.mode = 1 : r.hisuu = 4 : r.teibai0 = 5 : r.teibai1 = 6
        r.start_adr = &H1FFE00000L : r.offsetDATA = &H10
        Return r
    End Function

    ''' <summary>
    ''' Both ends are inclusive, so Page(7, 43) returns 37 bytes.
    ''' </summary>
    Private Shared Function Page(ByVal first As Integer, ByVal last As Integer) As Byte()
        Dim bytes(last - first) As Byte
        Array.Copy(gbTxbuf, first, bytes, 0, bytes.Length)
        Return bytes
    End Function

    <Fact>
    Public Sub RXPagePacksTheSelectedCPU()
        SelectCPU(RXRecord("0x9600"), "")
        gbRXFswAdrStart = &H12345678 : gbRXFswAdrEnd = &HABCD : gbEndian = 1
        Main.RXConfig.SecurityChk = True
        Dim rxPage As New RXPageClass(1)
        ' &H12345678 contributes only 56 78, and start_adr &H1FFE00000 contributes only FF E0 00
        ' 00. Wider values are cut to their low bytes and written high byte first. "0x9600" gives
        ' 96 00, and offsetDATA &H10 gives 00 00 00 10.
        Assert.Equal(New Byte() {&H56, &H78, &HAB, &HCD, 0, 1, &H23, &H45, 1, 7, 8, 9,
                                 &HA, &HB, &HC, &HD, &H96, 0, 60, 3, &H1F, 32, &HAB, 0,
                                 1, 4, 5, 6, &HFF, &HE0, 0, 0, 0, 0, 0, &H10, 0}, Page(7, 43))
        ' Byte 6 lies just below the page built at base 1, so it must stay as cleared.
        Assert.Equal(0, gbTxbuf(6))
    End Sub

    <Fact>
    Public Sub RXPageClampsBaudRateAndTakesIdFromField31()
        SelectCPU(RXRecord("115200"), String.Join(",", Enumerable.Repeat("x", 31)) & ", 0x89ABCDEF ")
        Main.RXConfig.SecurityChk = False
        gbEndian = &H81
        Dim rxPage As New RXPageClass(0)
        ' Byte 14 at base 0 is the position that held 1 at base 1 when SecurityChk was True.
        Assert.Equal(0, gbTxbuf(14))
        ' 115200 does not fit in 16 bits and is expected as FF FF.
        Assert.Equal(New Byte() {&HFF, &HFF}, Page(22, 23))
        Assert.Equal(New Byte() {&H89, &HAB, &HCD, &HEF}, Page(26, 29))

        ' With gbEndian &H80, the same four bytes come from dev_code0 to dev_code3 instead of
        ' field 31. "0XAB" shows that the hex prefix is matched in any case.
        gbEndian = &H80
        rxPage = New RXPageClass(0)
        Assert.Equal(New Byte() {&H1F, 32, &HAB, 0}, Page(26, 29))
    End Sub

    <Fact>
    Public Sub SPIFlashPagePacksTheSettings()
        Dim r As New CPUData()
        r.H8DF_block = 3 : r.Loop_Type = 4 : r.Ispkind = 80 : r.Lock_flg = &H80 : r.offsetDATA = &H1020304
        SelectCPU(r, "")
        Dim spi = Main.SPIFlashConfig
        spi.ASP.NVLB = "ABCDEFGHIJKLMNOP"
        spi.ASP.SPSR = 1
        spi.ASP.LockPassEnabled = True
        spi.ASP.NVLBEnabled = False
        spi.ASP.SPSREnabled = True
        spi.NVCR.Enabled = True
        spi.StatusRegister.Enabled = True
        spi.StatusRegister.BPLength = 2
        spi.StatusRegister.StatusRegister = &H8C
        Dim spiPage As New SPIFlashPageClass(10)
        ' The 16 NVLB bytes 65 to 80 appear in four 4-byte slices at different places in the page.
        ' SPSR 1 gives &HFD, and &H8C with BPLength 2 packs back to &H8C.
        Assert.Equal(New Byte() {3, 4, 65, 66, 67, 68, 69, 70, 71, 72, 80, &HFD, 73, 74, 75, 76,
                                 &HC5, &H8C, 0, &HFF, 77, 78, 79, 80, 1, 2, 3, 4, 0}, Page(10, 38))

        ' For Ispkind 90 and 92, byte 16 of the page follows gSecuFlg.
        For Each kind As Byte In New Byte() {90, 92}
            DAT(2).Ispkind = kind
            gSecuFlg = False
            spiPage = New SPIFlashPageClass(0)
            Assert.Equal(0, gbTxbuf(16))
            gSecuFlg = True
            spiPage = New SPIFlashPageClass(0)
            Assert.Equal(1, gbTxbuf(16))
        Next
    End Sub
End Class
