Imports System.IO

Public Class UpdateTests
    ''' <summary>
    ''' Rpd and Software are fixed byte patterns, so a file read back from the device folder can be
    ''' compared byte for byte with what was offered.
    ''' </summary>
    Private Shared ReadOnly Rpd As Byte() = Enumerable.Range(0, 200).Select(Function(i) CByte((i * 7) And &HFF)).ToArray()
    ''' <summary>
    ''' S3Mot splits Software's 130 bytes into a 64-byte record and a 66-byte record.
    ''' </summary>
    Private Shared ReadOnly Software As Byte() = Enumerable.Range(0, 130).Select(Function(i) CByte((i * 13 + 5) And &HFF)).ToArray()

    ''' <summary>One S-record line: S1, S2 or S3 with its count and checksum.</summary>
    Private Shared Function SRecord(ByVal type As Integer, ByVal address As UInteger, ByVal data As Byte()) As String
        Dim body As New List(Of Byte)
        ' The count byte covers the address bytes (type + 1: two for S1, three for S2, four for
        ' S3), the data and the checksum byte. For example, an S3 record with 64 data bytes has a
        ' count of 4 + 64 + 1 = 69.
        body.Add(CByte(type + 1 + data.Length + 1))
        ' BitConverter gives the low byte first on a little-endian machine, so taking type + 1
        ' bytes and reversing them gives the address most significant byte first. For example,
        ' &H10008 as S2 becomes 01 00 08.
        body.AddRange(BitConverter.GetBytes(address).Take(type + 1).Reverse())
        body.AddRange(data)
        ' The checksum is the ones' complement of the low byte of the sum of the count, address
        ' and data bytes.
        body.Add(CByte((Not body.Sum(Function(b) CInt(b))) And &HFF))
        Return "S" & type & String.Concat(body.Select(Function(b) b.ToString("X2")))
    End Function

    Private Shared Function Mot(ByVal ParamArray records As String()) As Byte()
        ' The records sit between a fixed header line and a fixed end line, with CRLF after every
        ' line, the last one included.
        Return Text.Encoding.ASCII.GetBytes("S00600004844521B" & vbCrLf & String.Join(vbCrLf, records) & vbCrLf & "S70500000000FA" & vbCrLf)
    End Function

    Private Shared Function S3Mot(ByVal address As UInteger, ByVal data As Byte()) As Byte()
        ' For Software at &H1000 this gives 64 bytes at 00001000 and 66 bytes at 00001040.
        Return Mot(SRecord(3, address, data.Take(64).ToArray()), SRecord(3, address + 64UI, data.Skip(64).ToArray()))
    End Function

    Private Shared Function Padded(ByVal data As Byte(), ByVal length As Integer) As Byte()
        ' The length must be at least data.Length, because Enumerable.Repeat throws on a negative
        ' count.
        Return data.Concat(Enumerable.Repeat(CByte(&HFF), length - data.Length)).ToArray()
    End Function

    <Fact>
    Public Sub CheckVersionShowsVersionsAndRefusesOldRpd()
        Using w As New UpdaterWindow()
            w.AddFile("isp1A00.mot", S3Mot(&H1000, Software))
            w.AddFile("REVB7FFF.rpd", Rpd)
            ' With only REVB7FFF.rpd present, the check ends in one refusal that names the full
            ' path, and no confirmation appears.
            w.Form.version_ch.PerformClick()
            Assert.StartsWith("Ver1.00", w.Form.ispNowVersion.Text)
            Assert.StartsWith("REV:0000B100", w.Form.ispNowRev.Text)
            Assert.Equal("Can not Write ! Version mismatch! FileName[" & Path.Combine(w.Firm320, "REVB7FFF.rpd") & "]", w.Seen.Single())

            ' With REVB8000.rpd beside the refused file, the confirmation appears. Answering
            ' Cancel stops before anything is sent, so firmware.bin stays absent.
            w.AddFile("REVB8000.rpd", Rpd)
            w.ConfirmAnswer = DialogResult.Cancel
            w.Form.version_ch.PerformClick()
            Assert.Equal("Versions of the device and of the update files. OK starts the update." & vbLf &
                         "Version: Ver1.00" & vbCrLf & "Revision: 0000B100" & vbCrLf & "MOT: isp1A00.mot" & vbCrLf & "RPD: REVB8000.rpd", w.Seen(1))
            Assert.Null(w.DeviceFile("firmware.bin"))

            ' A revision whose first hex digit is 8 or above.
            Environment.SetEnvironmentVariable("ISP_STUB_REVISION", "8000B100")
            ' Seen(2) is the third dialog, the confirmation again, still answered with Cancel.
            w.Form.version_ch.PerformClick()
            Assert.StartsWith("REV:8000B100", w.Form.ispNowRev.Text)
            Assert.Contains("Revision: 8000B100", w.Seen(2))
        End Using
    End Sub

    <Fact>
    Public Sub StartUpdateWritesFirmwareThenSoftware()
        Using w As New UpdaterWindow()
            ' A high address checks that software.adr holds the start address as eight hex digits
            ' followed by LF.
            w.AddFile("isp1A00.mot", S3Mot(&HFFF00000UI, Software))
            w.AddFile("REVB8100.rpd", Rpd)
            w.Form.btnStartUpdate.PerformClick()
            Assert.StartsWith("The following will be written.", w.Seen(0))
            Assert.Equal("I.S.P-320 will reset automatically.", w.Seen.Last())
            ' Exactly two dialogs means no error message came between the confirmation and the
            ' closing message.
            Assert.Equal(2, w.Seen.Count)
            Assert.Equal(Rpd, w.DeviceFile("firmware.bin"))
            ' The 130 bytes of Software come back with 14 bytes of FF, giving 144.
            Assert.Equal(Padded(Software, 144), w.DeviceFile("software.bin"))
            Assert.Equal("FFF00000" & vbLf, Text.Encoding.ASCII.GetString(w.DeviceFile("software.adr")))
        End Using
    End Sub

    <Fact>
    Public Sub KOnlyUpdateWritesOnlySoftware()
        Using w As New UpdaterWindow()
            ' KOnly is switched on through the window's own enableKonly, so the window updates
            ' exactly as it would for a granted password.
            w.KOnly = True
            w.AddFile("isp1A00.mot", S3Mot(&H2000, Software))
            w.AddFile("REVB8100.rpd", Rpd)
            w.Form.btnStartUpdate.PerformClick()
            ' In KOnly the version fields show dashes and the confirmation leaves out the RPD
            ' line, although an RPD file is present.
            Assert.Equal("------.mot", w.Form.ispNowVersion.Text)
            Assert.Equal("The following will be written. Start the update?" & vbLf &
                         "Version: ------" & vbCrLf & "Revision: ------" & vbCrLf & "MOT: isp1A00.mot", w.Seen(0))
            Assert.Equal("I.S.P-320 will reset automatically.", w.Seen.Last())
            ' The RPD file exists, so its absence on the device shows that KOnly skipped the
            ' firmware write.
            Assert.Null(w.DeviceFile("firmware.bin"))
            Assert.Equal(Padded(Software, 144), w.DeviceFile("software.bin"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingDeviceOrFilesStopTheUpdate()
        Using w As New UpdaterWindow()
            w.AddFile("isp1A00.mot", S3Mot(&H2000, Software))
            w.AddFile("REVB8100.rpd", Rpd)
            ' The device is reported absent before the click, so two not-found messages appear and
            ' no confirmation is shown.
            Environment.SetEnvironmentVariable("ISP_STUB_ABSENT", "1")
            w.Form.btnStartUpdate.PerformClick()
            Assert.Equal({"Taget Not Found", "Target not found."}, w.Seen)
        End Using
        Using w As New UpdaterWindow()
            ' Unplugged after the confirmation: the firmware length command fails.
            w.AddFile("isp1A00.mot", S3Mot(&H2000, Software))
            w.AddFile("REVB8100.rpd", Rpd)
            ' The device disappears only once the confirmation is answered, so Seen(0) is the
            ' confirmation and the only message after it is the write error.
            w.UnplugOnConfirm = True
            w.Form.btnStartUpdate.PerformClick()
            Assert.Equal({"Write Error!"}, w.Seen.Skip(1))
        End Using
        Using w As New UpdaterWindow()
            ' A missing MOT file stops the update at its first message, before any confirmation.
            w.AddFile("REVB8100.rpd", Rpd)
            w.Form.btnStartUpdate.PerformClick()
            Assert.Equal({"MOT file not found." & vbCr & "Reinstall host program."}, w.Seen)
        End Using
        Using w As New UpdaterWindow()
            w.AddFile("isp1A00.mot", S3Mot(&H2000, Software))
            w.Form.btnStartUpdate.PerformClick()
            Assert.Equal({"RPD file not found." & vbCr & "Reinstall host program."}, w.Seen)
            ' A missing RPD file stops the update even outside KOnly with a MOT file present, and
            ' the software is not written either.
            Assert.Null(w.DeviceFile("software.bin"))
        End Using
    End Sub

    <Fact>
    Public Sub NewestFilesAreWritten()
        Using w As New UpdaterWindow()
            ' Listed top folder first, so the newest comes between two older ones.
            Directory.CreateDirectory(Path.Combine(w.Firm320, "a", "b"))
            ' In each set the highest name wins (REVB8300, isp1B00), not the first listed or the
            ' last written; REVB8200 and isp1A10 are written later. The one- and two-byte files
            ' make a wrong pick show up in the compared bytes.
            w.AddFile("REVB8100.rpd", New Byte() {1})
            w.AddFile(Path.Combine("a", "REVB8300.rpd"), Rpd)
            w.AddFile(Path.Combine("a", "b", "REVB8200.rpd"), New Byte() {2})
            w.AddFile("isp1A00.mot", S3Mot(&H2000, New Byte() {1}))
            w.AddFile(Path.Combine("a", "isp1B00.mot"), S3Mot(&H2000, Software))
            w.AddFile(Path.Combine("a", "b", "isp1A10.mot"), S3Mot(&H2000, New Byte() {2}))
            w.Form.btnStartUpdate.PerformClick()
            Assert.Equal(Rpd, w.DeviceFile("firmware.bin"))
            Assert.Equal(Padded(Software, 144), w.DeviceFile("software.bin"))
        End Using
    End Sub

    <Fact>
    Public Sub MotRecordsAreParsedFilledAndPadded()
        Using w As New UpdaterWindow()
            w.KOnly = True
            w.AddFile("REVB8100.rpd", Rpd)
            Dim s1 = Software.Take(16).ToArray(), s2 = Software.Skip(16).Take(5).ToArray(), s3 = Software.Skip(21).Take(3).ToArray()
            ' S1 fills FFF0 to FFFF (16 bytes). S2 starts at 10008 after an 8-byte gap and covers
            ' 10008 to 1000C. S3 starts at 10010 after a 3-byte gap and covers 10010 to 10012.
            ' That is 35 bytes in all, and 13 bytes of FF bring the total to 48, as 130 bytes
            ' become 144.
            w.AddFile("isp1A00.mot", Mot(SRecord(1, &HFFF0, s1), SRecord(2, &H10008, s2), SRecord(3, &H10010, s3)))
            w.Form.btnStartUpdate.PerformClick()
            Dim ff = Function(n As Integer) Enumerable.Repeat(CByte(&HFF), n)
            Assert.Equal(s1.Concat(ff(8)).Concat(s2).Concat(ff(3)).Concat(s3).Concat(ff(13)).ToArray(), w.DeviceFile("software.bin"))
            ' The address file holds the lowest record address, taken from the S1 record and
            ' widened to eight hex digits.
            Assert.Equal("0000FFF0" & vbLf, Text.Encoding.ASCII.GetString(w.DeviceFile("software.adr")))
        End Using
    End Sub
End Class
