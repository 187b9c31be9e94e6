<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The assembly attribute above turns off parallel runs because these tests write shared globals
''' such as gbID.
''' </summary>
Public Class SettingsTests
    ''' <summary>
    ''' Checks indices 0 to last inclusive, so a last of 15 covers 16 bytes.
    ''' </summary>
    Private Shared Function AllFF(ByVal id As Byte(), ByVal last As Integer) As Boolean
        For i = 0 To last
            If id(i) <> &HFF Then Return False
        Next
        Return True
    End Function

    <Fact>
    Public Sub IdInitResetsOnlyTheId()
        Dim ra As New RAClass()
        Dim rxv2 As New RXv2Class()
        Dim rx As New RXClass()
        Dim tx As New TX03Class()
        Dim up As New uPClass()
        Dim st As New STClass()
        Assert.True(AllFF(ra.Id, 15) AndAlso AllFF(rxv2.Id, 15) AndAlso AllFF(rx.ID, 15))
        Assert.True(AllFF(tx.Id, 23))
        ' Only bytes 0 to 23 of the TX03 ID start as FF. Byte 24 starts at 0 and keeps the 5
        ' written below.
        Assert.Equal(0, tx.Id(24))
        Assert.Equal("", up.TxtSecuIDUP)

        ra.Id(3) = 1 : ra.ConfChk = True
        rxv2.Id(15) = 2 : rxv2.LockBit = True
        rx.ID(0) = 3 : rx.SecurityChk = True
        tx.Id(23) = 4 : tx.Id(24) = 5
        up.TxtSecuIDUP = "123" : up.TxtOptionBytesUP = "AB"
        st.TxtOptionBytes = "CD"
        For Each item As IIdInit In New IIdInit() {ra, rxv2, rx, tx, up, st}
            item.IdInit()
        Next

        Assert.True(AllFF(ra.Id, 15) AndAlso ra.ConfChk)
        Assert.True(AllFF(rxv2.Id, 15) AndAlso rxv2.LockBit)
        Assert.True(AllFF(rx.ID, 15) AndAlso rx.SecurityChk)
        Assert.True(AllFF(tx.Id, 23))
        Assert.Equal(5, tx.Id(24))
        Assert.Equal("", up.TxtSecuIDUP)
        Assert.Equal("AB", up.TxtOptionBytesUP)
        Assert.Equal("CD", st.TxtOptionBytes)
    End Sub

    <Fact>
    Public Sub RAIsValidID()
        Dim ra As New RAClass()
        Assert.True(ra.IsValidID())
        ' The default ID and a copy of RAClass.ALeRASE are both accepted, and a 0 in byte 15 is
        ' rejected. Then &H80 in byte 0 makes the same ID accepted again.
        RAClass.ALeRASE.CopyTo(ra.Id)
        Assert.True(ra.IsValidID())
        ra.Id(15) = 0
        Assert.False(ra.IsValidID())
        ra.Id(0) = &H80
        Assert.True(ra.IsValidID())
    End Sub

    <Fact>
    Public Sub StatusRegisterPacksAsManyBPBitsAsBPLength()
        Dim sr As New SPIFlashClass.StatusRegisterClass()
        ' With BPLength 0, &HFF keeps only SRWD and TopBottom, so the packed value is &HA0. With
        ' BPLength 3 it becomes &HA0 Or &H10 Or &H8 Or &H4 = &HBC.
        sr.StatusRegister = &HFF
        Assert.True(sr.SRWD AndAlso sr.TopBottom)
        Assert.Equal(New Boolean() {False, False, False, False}, sr.BP)
        Assert.Equal(&HA0, sr.StatusRegister)

        sr.BPLength = 3
        sr.StatusRegister = &HFF
        Assert.Equal(New Boolean() {True, True, True, False}, sr.BP)
        Assert.Equal(&HBC, sr.StatusRegister)

        sr.BPLength = 4
        ' &H44 sets only BP3 and BP0, and BP3 is stored because BPLength is 4.
        sr.StatusRegister = &H44
        Assert.False(sr.SRWD OrElse sr.TopBottom)
        Assert.Equal(New Boolean() {True, False, False, True}, sr.BP)
        Assert.Equal(&H44, sr.StatusRegister)
    End Sub

    <Fact>
    Public Sub NVCRSetterUnpacksAndIndexesMapToCodes()
        Dim nvcr As New SPIFlashClass.NVCRClass()
        Assert.Equal(5, nvcr.XIP)
        Assert.Equal(3, nvcr.ODS)
        ' &HA4C0 splits as 1010, 010, 011, 0, 0. That gives DummyClock 10, XIP code 2 (index 2)
        ' and ODS code 3, which maps to index 1, with DTR and ResetHold off.
        nvcr.NVCR = &HA4C0US  '1010 010 011 0 0 0000
        Assert.Equal(10, nvcr.DummyClock)
        Assert.Equal(2, nvcr.XIP)
        Assert.Equal(1, nvcr.ODS)
        Assert.False(nvcr.DTR OrElse nvcr.ResetHold)
        Assert.Equal(255, nvcr.NVCR)

        ' &H30 sets only bits 5 and 4. XIP code 0 is index 0, and ODS code 0 has no enum name, so
        ' its getter returns 0.
        nvcr.NVCR = &H30US    'XIP 0, ODS 0 (no name), DTR and ResetHold
        Assert.Equal(0, nvcr.XIP)
        Assert.Equal(0, nvcr.ODS)
        Assert.True(nvcr.DTR AndAlso nvcr.ResetHold)

        nvcr.XIP = 4 : nvcr.ODS = 2
        Assert.Equal(4, nvcr.XIP)
        Assert.Equal(2, nvcr.ODS)
        ' Out-of-range indexes fall back to disabled XIP and 30 ohms.
        nvcr.XIP = 9 : nvcr.ODS = 9
        Assert.Equal(5, nvcr.XIP)
        Assert.Equal(3, nvcr.ODS)
    End Sub

    <Fact>
    Public Sub ASPSettings()
        Dim asp As New SPIFlashClass.ASPClass()
        Assert.Equal(0, asp.SPSR)
        asp.SPSR = 1
        Assert.Equal(SPIFlashClass.ASPClass.SPSREnum.SectorProtection, asp._SPSR)
        asp.SPSR = 7
        Assert.Equal(0, asp.SPSR)

        asp.UnlockPassword = "0011223344556677"
        ' "ZZ" fails the hex check and is stored as &HFF, which shows in the last byte.
        asp.LockPassword = "8899AABBCCDDEEZZ"
        Assert.Equal("0011223344556677", asp.UnlockPassword)
        Assert.Equal("8899AABBCCDDEEFF", asp.LockPassword)
        ' The unlock password fills gbID 0 to 7 and the lock password fills gbID 8 to 15.
        Assert.Equal(New Byte() {0, &H11, &H22, &H33, &H44, &H55, &H66, &H77,
                                 &H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}, gbID)
        ' "12" is padded with spaces, and each all-space pair fails the check and becomes FF.
        asp.LockPassword = "12"
        Assert.Equal("12FFFFFFFFFFFFFF", asp.LockPassword)

        ' The text is padded to 16 bytes ending in &H20, and the getter removes both the padding
        ' and the inner space.
        asp.NVLB = "0 1"
        Assert.Equal(16, asp._NVLB.Length)
        Assert.Equal(&H20, asp._NVLB(15))
        Assert.Equal("01", asp.NVLB)

        asp.LockPassEnabled = True
        asp.SPSR = 1
        asp.IdInit()
        Assert.False(asp.LockPassEnabled)
        Assert.Equal(1, asp.SPSR)
        Assert.Equal("01", asp.NVLB)
        Assert.Equal(Enumerable.Repeat(CByte(&HFF), 16).ToArray(), gbID)
    End Sub

    <Fact>
    Public Sub GetPageNumber()
        Assert.Equal("1,3-5", SPIFlashClass.GetPageNumber("1,3-5", 5))
        ' Each entry fails a different check: empty text, a non-digit at either end, two
        ' non-digits in a row, a range that does not rise, a chained range, a page above 5, or a
        ' letter.
        For Each bad In New String() {"", ",1", "1-", "1,,2", "1-,2", "5-3", "3-3", "1-2-3", "1,6", "2-6", "1a"}
            Assert.Equal("0", SPIFlashClass.GetPageNumber(bad, 5))
        Next
    End Sub

    <Fact>
    Public Sub ReloadRaisesRecieveEnd()
        Dim spi As New SPIFlashClass()
        Dim raised As Object = Nothing
        AddHandler spi.RecieveEnd, Sub(sender, e) raised = sender
        ' The handler is added after the constructor's own Reload, so only this call is caught.
        spi.Reload()
        Assert.Same(spi, raised)
    End Sub
End Class
