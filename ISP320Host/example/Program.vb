''' <summary>
''' Plays the host's part: fills one RX and one SPI flash CPU record, selects each in turn, sets
''' the main form's settings, builds both pages and prints their bytes in hex.
''' </summary>
Module Program
    ''' <summary>
    ''' Settings are assigned and infoCPU.IndexCPU is switched before each page object is created,
    ''' so each page is built from the chosen DAT record.
    ''' </summary>
    Sub Main()
        ' ReDim with upper bound 1 gives indices 0 and 1 in both arrays, which must line up
        ' because SplitBuff holds each CPU's line at the same index as DAT.
        ReDim DAT(1)
        ReDim SplitBuff(1)

        'RX CPU
        DAT(0).PgmLen = &H200000
        DAT(0).Loop_Type = 2
        DAT(0).Pwait_Type = 3
        DAT(0).H8DF_block = 4
        DAT(0).H8DF_G = &H10203
        DAT(0).BaudRate = "115200"
        DAT(0).Ispkind = 60
        DAT(0).MRomPattern = 1
        DAT(0).dev_code0 = "0x11"
        DAT(0).dev_code1 = "0x22"
        DAT(0).dev_code2 = "0x33"
        DAT(0).dev_code3 = "68"
        DAT(0).mode = 0
        DAT(0).hisuu = 8
        DAT(0).teibai0 = 1
        DAT(0).teibai1 = 2
        DAT(0).start_adr = &HFFE00000
        DAT(0).offsetDATA = &H1000
        ' "RX" is field 0, so after 31 commas the hex text is field 31 of the comma-split line.
        SplitBuff(0) = "RX" & New String(","c, 31) & "0x12345678"

        'SPI flash CPU
        DAT(1).H8DF_block = 9
        DAT(1).Loop_Type = 1
        DAT(1).Ispkind = 80
        DAT(1).Lock_flg = &H80
        DAT(1).offsetDATA = &H20000
        SplitBuff(1) = "SPI"

        ' Creating the form sets frmMain.MainForm, so the settings below must go on this instance.
        Dim main As New frmMain()
        main.RXConfig.SecurityChk = True
        main.SPIFlashConfig.ASP.LockPassEnabled = True
        main.SPIFlashConfig.ASP.NVLB = "1234"
        main.SPIFlashConfig.StatusRegister.Enabled = True
        ' BPLength must be set before StatusRegister, because with the default 0 the setter clears
        ' every BP entry. With 3, &H9C keeps SRWD, BP2, BP1 and BP0.
        main.SPIFlashConfig.StatusRegister.BPLength = 3
        main.SPIFlashConfig.StatusRegister.StatusRegister = &H9C

        gbRXFswAdrStart = &H1000
        gbRXFswAdrEnd = &H1FFF
        gbEndian = &H81
        infoCPU.IndexCPU = 0
        Dim rxPage As New RXPageClass(0)
        Print("RX page", 6, 42)

        infoCPU.IndexCPU = 1
        Dim spiPage As New SPIFlashPageClass(64)
        Print("SPI flash page", 64, 64 + 28)
    End Sub

    Private Sub Print(ByVal title As String, ByVal first As Integer, ByVal last As Integer)
        Console.WriteLine(title & " (gbTxbuf " & first & " to " & last & "):")
        Dim line As New System.Text.StringBuilder()
        ' The range is inclusive, so 6 to 42 prints 37 bytes, each as two uppercase hex digits and
        ' a space. TrimEnd drops the final space.
        For i = first To last
            line.Append(gbTxbuf(i).ToString("X2")).Append(" "c)
        Next
        Console.WriteLine(line.ToString().TrimEnd())
    End Sub
End Module
