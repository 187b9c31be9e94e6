''' <summary>
''' Fills gbTxbuf from index through index+28 with the SPI flash settings of
''' frmMain.MainForm.SPIFlashConfig and the current DAT entry, keeping no state of its own. The 16
''' _NVLB bytes go out in four groups of four at index+2, +6, +12 and +20, between the erase block,
''' loop type, Ispkind at +10 and the raw SPSR code at +11. Byte +16 is gSecuFlg as 0 or 1 when
''' Ispkind is 90 or 92. Otherwise it packs lock password bit 0, NVLB bit 1, SPSR bit 2, status
''' register bit 6 and Lock_flg bit 7, with NVCR adding nothing. Status register, NVCR high byte
''' first and big-endian offsetDATA follow.
''' </summary>
Friend Class SPIFlashPageClass

#Region " sub "


    ''' <param name="index">送信データバッファインデックス</param>
    Friend Sub New(ByVal index As Integer)
        SetTxData(index)
    End Sub

    ''' <summary>
    ''' 送信データ情報設定
    ''' </summary>
    ''' <param name="index">送信データバッファインデックス</param>
    Private Sub SetTxData(ByVal index As Integer)
        Dim spiflash As SPIFlashClass = frmMain.MainForm.SPIFlashConfig

        gbTxbuf(index + 0) = DAT(infoCPU.IndexCPU).H8DF_block
        gbTxbuf(index + 1) = DAT(infoCPU.IndexCPU).Loop_Type
        Array.Copy(frmMain.MainForm.SPIFlashConfig.ASP._NVLB, 0, gbTxbuf, index + 2, 4)
        Array.Copy(frmMain.MainForm.SPIFlashConfig.ASP._NVLB, 4, gbTxbuf, index + 6, 4)
        gbTxbuf(index + 10) = DAT(infoCPU.IndexCPU).Ispkind

        gbTxbuf(index + 11) = CByte(spiflash.ASP._SPSR)
        Array.Copy(frmMain.MainForm.SPIFlashConfig.ASP._NVLB, 8, gbTxbuf, index + 12, 4)
        If DAT(infoCPU.IndexCPU).Ispkind = 90 Then
            gbTxbuf(index + 16) = CByte(If(gSecuFlg, 1, 0))
        ElseIf DAT(infoCPU.IndexCPU).Ispkind = 92 Then
            gbTxbuf(index + 16) = CByte(If(gSecuFlg, 1, 0))
        Else
            gbTxbuf(index + 16) = CByte(If(spiflash.ASP.LockPassEnabled, 1, 0) _
            Or If(spiflash.ASP.NVLBEnabled, 2, 0) _
            Or If(spiflash.ASP.SPSREnabled, 4, 0) _
            Or If(spiflash.NVCR.Enabled, 0, 0) _
            Or If(spiflash.StatusRegister.Enabled, &H40, 0) _
            Or If((DAT(infoCPU.IndexCPU).Lock_flg And &H80) <> 0, &H80, 0))
        End If

        gbTxbuf(index + 17) = spiflash.StatusRegister.StatusRegister
        gbTxbuf(index + 18) = CByte((spiflash.NVCR.NVCR And &HFF00) >> 8)
        gbTxbuf(index + 19) = CByte(spiflash.NVCR.NVCR And &HFF)
        Array.Copy(frmMain.MainForm.SPIFlashConfig.ASP._NVLB, 12, gbTxbuf, index + 20, 4)

        Dim sLng As Long = DAT(infoCPU.IndexCPU).offsetDATA
        gbTxbuf(index + 24) = CByte(sLng >> 24 And &HFF)
        gbTxbuf(index + 25) = CByte(sLng >> 16 And &HFF)
        gbTxbuf(index + 26) = CByte(sLng >> 8 And &HFF)
        gbTxbuf(index + 27) = CByte(sLng >> &H0 And &HFF)

        gbTxbuf(index + 28) = 0
        spiflash = Nothing
    End Sub

#End Region
End Class
