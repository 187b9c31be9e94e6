' Updates a USB-connected device in two stages. A button click reads the device's version and
' revision, then picks the newest revision file (.rpd) and software file (.mot) found under
' PathLocal320, and asks for confirmation. HardwareUpdate then sends the revision file in 64-byte
' acknowledged blocks, sends a closing checksum and reads the image back to verify it.
' SoftwareUpdate320 turns the Motorola S-record file into a padded binary image and streams it as
' checksummed start, data and end records. Both stages share txbuf/rxbuf, MOTdat and the gOpen
' flag (-1 while a handle is open), and each closes the handle when it finishes. A
' password-protected KOnly mode skips the device query, the first stage and the start command.
Option Strict Off
Option Explicit On

Imports System
Imports System.Text
Imports System.IO
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Class frmUpDate320
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Holds the form's default instance. It is set by the constructor only when DefInstance is
    ''' creating the form, or when this form type declares the program's entry point.
    ''' </summary>
    Private Shared m_vb6FormDefInstance As frmUpDate320
    Private Shared m_InitializingDefInstance As Boolean

    Private Const REV_M95110 As UInt32 = &H233F

    ''' <summary>
    ''' True only after the Ctrl+Shift+K password dialog returns OK. While set, the device version
    ''' query, the revision check, HardwareUpdate and the software start command are all skipped.
    ''' </summary>
    Private KOnly As Boolean = False
    Private progress As Integer
    ''' <summary>
    ''' Transmit frame for the software records, 257 bytes, reused by every record. Each record
    ''' overwrites only the header fields and data it sends.
    ''' </summary>
    Private UpdateTxBuff(256) As Byte
    ''' <summary>
    ''' Receive buffer passed to every record exchange. SendReceiveRes also reads its response-type
    ''' byte to decide whether to resend.
    ''' </summary>
    Private UpdateRxBuff(5) As Byte

    ''' <summary>
    ''' Error codes taken from the field byte of an updater reply that is not an Ack. COM_ERR is
    ''' produced locally when the exchange itself fails.
    ''' </summary>
    Public Enum FieldType As Integer
        NO_ERR = 0
        COM_ERR = 1
        FLASH_INITIALIZE_ERR = &HE1
        SECURITY_CODE_ERR = &HE2
        ROM_ERASE_ERR = &HE3
        PARAMETER_ERR = &HE4
        VERIFY_ERR = &HE5
        OPTION_SETTINGS_MEMORY_WRITE_ERR = &HE6
        COPY_ERR = &HE7
        UNUSED_AREA_ERR = &HE8
    End Enum

    ''' <summary>
    ''' Record-type byte placed first in each software record: one start record, many data records,
    ''' then one end record.
    ''' </summary>
    Public Enum UpdaterCmd As Integer
        REC_TYPE_START = &H0
        REC_TYPE_DATA = &HF
        REC_TYPE_END = &HF0
        REC_TYPE_RESPONSE = &HFF
        REC_TYPE_REPEAT_RESPONSE = &HFE
    End Enum
    ''' <summary>
    ''' Response-type byte of an updater reply. Ack means success, and ReqReSend makes
    ''' SendReceiveRes repeat the same frame.
    ''' </summary>
    Public Enum UpdaterResType As Integer
        Ack = &H0
        ReqReSend = &HF
        Nak = &HF0
    End Enum

    ''' <summary>
    ''' Result of getFilenameFirm. procUpdate treats every value except OK as a missing revision
    ''' file.
    ''' </summary>
    Public Enum engetFilenameFirmRes As Byte
        UNKNOWN_ERR = 0
        OK = 1
        NO_RDP_FILE = 2
    End Enum

    Public Sub New()
        MyBase.New()
        ' Only the first qualifying instance is recorded. Forms made later with New do not replace
        ' it unless the stored one has been disposed and DefInstance rebuilds it.
        If m_vb6FormDefInstance Is Nothing Then
            If m_InitializingDefInstance Then
                m_vb6FormDefInstance = Me
            Else
                Try
                    ' Entry-point lookup can fail, so errors are swallowed and the instance is
                    ' then simply not recorded.
                    If System.Reflection.Assembly.GetExecutingAssembly.EntryPoint.DeclaringType Is Me.GetType Then
                        m_vb6FormDefInstance = Me
                    End If
                Catch
                End Try
            End If
        End If
        InitializeComponent()
    End Sub

    Public Shared Property DefInstance() As frmUpDate320
        Get
            ' A disposed form is replaced. The flag around the New call lets the constructor store
            ' the fresh instance.
            If m_vb6FormDefInstance Is Nothing OrElse m_vb6FormDefInstance.IsDisposed Then
                m_InitializingDefInstance = True
                m_vb6FormDefInstance = New frmUpDate320()
                m_InitializingDefInstance = False
            End If
            Return m_vb6FormDefInstance
        End Get
        Set(ByVal Value As frmUpDate320)
            m_vb6FormDefInstance = Value
        End Set
    End Property

    Public Sub mnuFileExit_Popup(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        mnuFileExit_Click(eventSender, eventArgs)
    End Sub
    Public Sub mnuFileExit_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Returns True once the device answers the version query. The revision's first eight
    ''' characters are parsed as hex, so a non-hex revision raises instead of returning False.
    ''' </summary>
    Private Function getVersetDLL() As Boolean
        Dim ret As Boolean = False
        Dim RevNum As UInt32

        If GetISPVER_REV(1) <> 0 Then
            Return ret
        End If
        RevNum = System.Convert.ToUInt32(up_ISP_nowRev.Substring(0, 8), 16)
        ret = True

        Return ret
    End Function

    Private Sub frmUpDate_KeyDown(ByVal sender As Object, _
                              ByVal e As System.Windows.Forms.KeyEventArgs) _
         Handles MyBase.KeyDown

        If e.KeyCode = Keys.K _
             AndAlso e.Control = True _
             AndAlso e.Shift = True Then

            ' KOnly is cleared before the dialog, so a cancelled or failed password leaves the
            ' normal mode in force.
            enableKonly(False)
            Dim ret As DialogResult = frmPassWord.ShowDialog()
            If ret = Windows.Forms.DialogResult.OK Then
                enableKonly(True)
            End If
        End If
    End Sub
    Private Sub enableKonly(ByVal enabled As Boolean)
        KOnly = enabled
        Dim ovl As String
        If KOnly = True Then
            ovl = "I.S.P-320 Updater(KOnly)"
        Else
            ovl = "I.S.P-320 Updater"
        End If
        Me.Text = ovl
        ' Lets the new caption paint right away.
        Application.DoEvents()
    End Sub
    '----------------------------------------------------------------------------------------------------------
    '   Load
    '----------------------------------------------------------------------------------------------------------
    Private Sub Form1_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        Dim errcode As Short
        Dim sb As New StringBuilder(1000)

        ' UBound greater than 0 means at least two processes share this process's name. The new
        ' copy then ends at once.
        If UBound(Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName)) > 0 Then
            MsgBox("Already Program Running    ", MsgBoxStyle.OkOnly, "ERROR")
            End
        End If
        errcode = TestDLL()

        lSize = &H80000
        If My.Settings.UpDate IsNot Nothing Then
            currentUpdate = My.Settings.UpDate
        End If

        ' New Byte(1024 * 1024) makes 1048577 bytes. HardwareUpdate reads the whole revision file
        ' into it, so the file must fit.
        MOTdat = New Byte(1024 * 1024) {}

        lblIndicator.Text = ""

        WRmode = 0

    End Sub

    Private Sub Form1_Closed(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Closed
        ' Releases the WinUSB handles only if an update left them open.
        If gOpen = -1 Then
            CloseHandles_WinUSB()

            gOpen = 0

        End If

        ' Save user preference
        My.Settings.UpDate = currentUpdate
        My.Settings.Save()

    End Sub

    Private Sub btnStartUpdate_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnStartUpdate.Click
        ' Buttons stay disabled for the whole run because DoEvents calls inside it would otherwise
        ' let a second click start another update.
        enableCtrls(False)
        procUpdate(enMode.ConfirmUpgrade)
        enableCtrls(True)
    End Sub
    Private Sub procUpdate(ByVal mode As enMode)
        Dim tag As Integer
        Dim rtn As Integer
        ' In KOnly mode no device is queried, so placeholders fill the version labels.
        If KOnly Then
            up_ISP_nowVer = "------"
            up_ISP_nowRev = "------"
        Else
            If getVersetDLL() = False Then
                MsgBox("Target not found.")
                Exit Sub
            End If
        End If
        ispNowVersion.Text = up_ISP_nowVer + ".mot"
        ispNowRev.Text = "REV:" + up_ISP_nowRev + ".rpd"

        ' FileNameMOT is set here by reference. The revision file is looked up only after a .mot
        ' file is found.
        If getFilenameSoft320(FileNameMOT) = False Then
            System.Windows.Forms.MessageBox.Show("MOT file not found." & vbCr & "Reinstall host program.")
        Else
            rtn = getFilenameFirm()
            Select Case rtn
                Case engetFilenameFirmRes.OK
                Case engetFilenameFirmRes.UNKNOWN_ERR, engetFilenameFirmRes.NO_RDP_FILE
                    System.Windows.Forms.MessageBox.Show("RPD file not found." & vbCr & "Reinstall host program.")
                    Exit Sub
                Case Else
                    System.Windows.Forms.MessageBox.Show("RPD file not found." & vbCr & "Reinstall host program.")
                    Exit Sub
            End Select
            Dim MainVer As String
            ' The last characters of the revision file name are cut apart. MainVer is read as four
            ' hex digits, and in Compare mode a value below 32768 (&H8000) stops the write before
            ' anything is sent.
            Dim extPhase As String = sRight(FileNameFPGA, 3)
            Dim extType As String = sRight(FileNameFPGA, 11)
            extType = sLeft(extType, 3)
            MainVer = sRight(FileNameFPGA, 8)
            MainVer = sLeft(MainVer, 4)
            If KOnly = True Then
            Else
                tag = Convert.ToInt32(MainVer, 16)
                Select Case VerInfo
                    Case VER_INFO.Compare
                        If tag < 32768 Then ' min Compare
                            MessageBox.Show("Can not Write ! Version mismatch! FileName[" + FileNameFPGA + "]")
                            Exit Sub
                        End If
                End Select
            End If
            ' The confirm dialog gets the mode, so the same path serves both the update button and
            ' the version button. Nothing is written unless the user presses OK.
            Dim fconf As New frmConfirm(KOnly)
            fconf.Mode = mode
            If fconf.ShowDialog() <> Windows.Forms.DialogResult.OK Then
                Exit Sub
            End If
            attend1.Text = "Doing Update! Do not interrupt the update. And, do not turn off the power of I.S.P while doing update."

            Application.DoEvents()
            ProgressBar1.Visible = True

            On Error GoTo 0

            ' The revision image goes first. A nonzero result jumps to get_io_ng, which hides the
            ' progress bar and reports a write error without running the software stage.
            If KOnly = False Then
                rtn = HardwareUpdate
                On Error GoTo get_io_ng
                If rtn <> 0 Then
                    GoTo get_io_ng
                End If
            End If

            progress = 25
            rtn = SoftwareUpdate320

            ' Success leaves at once. A nonzero result falls through to the same error handling as
            ' a failed HardwareUpdate.
            If rtn = 0 Then
                Exit Sub
            End If
get_io_ng:
            ProgressBar1.Value = 0
            ProgressBar1.Visible = False
            MessageBox.Show("Write Error!")
        End If
        attend1.Text = ""
        lblIndicator.Text = ""

    End Sub
    Private Function getFilenameSoft320(ByRef filename As String) As Boolean

        Dim filter As String = "isp1*.mot"
        Dim files As String()
        ' Searches PathLocal320 and all of its subfolders. With several matches, LatestFileIndex
        ' picks the one with the highest version.
        files = Directory.GetFiles(PathLocal320, filter, SearchOption.AllDirectories)
        If files.Length < 1 Then
            Return False
        End If
        filename = files(LatestFileIndex(files))
        Return True
    End Function
    Private Function LatestFileIndex(ByVal files As String()) As Integer
        ' Linear scan keeping the highest numVer value. Because the test is strict, the earliest
        ' of equal versions wins.
        Dim latestIndex As Integer = 0
        Dim latestStr As String = ver(files(0))
        For i As Integer = 1 To files.Length - 1
            Dim tmp As String = ver(files(i))
            If later(tmp, latestStr) = True Then
                latestIndex = i
                latestStr = tmp
            End If
        Next
        Return latestIndex
    End Function
    Private Function ver(ByVal str As String) As String
        Dim ret As String = str
        ret = Path.GetFileName(ret)
        ' Cuts the four-character extension, then the first three characters. For example,
        ' "isp1234.mot" becomes "1234" and "REVB8001.rpd" becomes "B8001".
        ret = ret.Substring(0, ret.Length - 4)  ' Remove extension;
        ret = ret.Substring(3)                  ' Delete prefix;
        Return ret
    End Function
    Private Function later(ByVal a As String, ByVal b As String) As Boolean
        Dim ret As Boolean = False
        Dim numA As Integer = numVer(a)
        Dim numB As Integer = numVer(b)
        If numA > numB Then
            ret = True
        End If
        Return ret
    End Function
    Private Function numVer(ByVal ver As String) As Integer
        ' Packs the first four characters into one integer, first character in the top byte,
        ' padding short strings with spaces. "1234" gives &H31323334, so later versions compare as
        ' larger only by these four characters.
        Dim sVer As String = ver.PadRight(4, " ")
        Dim num As Integer
        num = (Asc(sVer.Substring(0, 1)) << 24)
        num += (Asc(sVer.Substring(1, 1)) << 16)
        num += (Asc(sVer.Substring(2, 1)) << 8)
        num += Asc(sVer.Substring(3, 1))
        Return num
    End Function

    '*******************************************************************************/
    '* Function Name  : UpdaterMsgCheckSum                                          */
    '* Description    : calculate updater's Checksum                                */
    '* Input          : Filled data buffer                                          */
    '* Output         : None                                                        */
    '* Return         : CheckSum value                                              */
    '*******************************************************************************/
    Private Function UpdaterMsgCheckSum(ByVal buf As Byte(), ByVal len As Integer) As Byte
        ' Sums the bytes modulo 256, masking after each addition so the UInt16 never overflows,
        ' and returns the one's complement. For bytes &H0F and &H02 the sum is &H11 and the result
        ' is &HEE.
        Dim chk As UInt16
        For i As Integer = 0 To len - 1
            chk += buf(0 + i)
            chk = chk And &HFF
        Next
        Return CByte((Not chk) And &HFF)
    End Function
    Private Sub AnalyzeLine(ByVal line As String, ByRef byteCount As Integer, ByRef data As String, ByRef currentAddress As UInt32)
        Try
            ' Address width in hex characters: 4 for S1, 6 for S2, and 8 for any other record
            ' (MotToBinArray only passes S3 here).
            Dim addressLen As Integer = If(line.StartsWith("S1"), 4, If(line.StartsWith("S2"), 6, 8))
            ' The count field less the address bytes and the checksum byte is the data length. An
            ' S3 count of &H15 (21) gives 16 data bytes, read as 32 hex characters.
            byteCount = Convert.ToUInt32(line.Substring(2, 2), 16) - addressLen \ 2 - 1
            ' Data begins after the two-character type, the two-character count and the address.
            ' For an S1 record that is character 8.
            Dim startIndex_Data As Integer = 4 + addressLen
            data = line.Substring(startIndex_Data, byteCount * 2)
            currentAddress = Convert.ToUInt32(line.Substring(4, addressLen), 16)
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub stringToByteArray(ByVal data As String, ByRef dstBin As System.Collections.Generic.List(Of Byte))
        Try
            For startIndex As Integer = 0 To data.Length - 1 Step 2
                ' Each pair of hex characters becomes one byte. An odd leftover character or a
                ' non-hex pair raises from Convert.ToByte.
                dstBin.Add(Convert.ToByte(data.Substring(startIndex, 2), 16))
            Next
        Catch ex As Exception
            Throw ex
        End Try
    End Sub
    Private Sub fillBytes(ByRef dstBin As System.Collections.Generic.List(Of Byte))
        Try
            ' Pads to the next 16-byte boundary with &HFF. 100 bytes (remainder 4) gains 12,
            ' reaching 112, while a count already on a boundary gains a full 16.
            Dim amari As Integer = (dstBin.Count Mod 16)
            Dim invalidDataNum As Integer = (16 - amari)
            dstBin.AddRange(Enumerable.Repeat(Of Byte)(&HFF, invalidDataNum))
        Catch ex As Exception
            Throw ex
        End Try

    End Sub
    Private Sub convertEndian(ByRef buf As Byte(), ByVal len As UInt32)
        For i As UInt32 = 8 To len - 4 Step 4
            Array.Reverse(buf, i, 4)
        Next
    End Sub
    '*******************************************************************************/
    '* Function Name  : MotToBinArray                                               */
    '* Description    : Trans mot file to bin array                                 */
    '* Input          : .Mot filename, data buffer                                  */
    '*******************************************************************************/
    Private Function MotToBinArray(ByVal filename As String, ByRef dst As UpdateSoftData) As Boolean
        Try
            Dim dstBin As New List(Of Byte)
            Dim currentAdr As UInt32 = 0
            Dim isFirst As Boolean = True
            ' Only S1/S2/S3 data records are used. Header, count and termination records are
            ' skipped.
            For Each line As String In System.IO.File.ReadLines(filename, Encoding.UTF8)
                If line.StartsWith("S1") = False AndAlso line.StartsWith("S2") = False _
                    AndAlso line.StartsWith("S3") = False Then
                    Continue For
                End If
                Dim byteCount As Integer = 0
                Dim strdata As String = ""
                Dim adr As UInt32 = 0
                AnalyzeLine(line, byteCount, strdata, adr)
                ' The first data record's address becomes the image's start address, and every
                ' later byte is placed relative to it.
                If isFirst = True Then
                    dst.StartAdr = adr
                End If
                ' A forward jump in address is filled with &HFF. For example, after a record
                ' ending at &H1010, a record at &H1020 adds 16 filler bytes. Records at or below
                ' the expected address are simply appended.
                If isFirst = False AndAlso adr > currentAdr Then
                    Dim blank As UInt32 = adr - currentAdr
                    dstBin.AddRange(Enumerable.Repeat(Of Byte)(&HFF, blank))
                End If
                isFirst = False
                currentAdr = adr + byteCount 'Next Address
                stringToByteArray(strdata, dstBin)
            Next
            fillBytes(dstBin)

            Dim aryBin As Byte() = dstBin.ToArray()
            ReDim dst.Bin(aryBin.Count - 1)
            Array.Copy(aryBin, dst.Bin, aryBin.Count)
            ' Success is reported as False, which SoftwareUpdate320's CInt turns into 0, the value
            ' it treats as success. Parse errors come back as exceptions instead.
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    '******************************************************************************/
    '* Function Name  : SendMsgReceiveReply                                         */
    '* Description    : Send A message to ISPUpdater.exe, Receive Status from it.   */
    '* Output         : txbuf	: Data to be sent                                   */
    '*                  rxbuf  : Received Data                                      */
    '* Return         : FieldType.                                                  */
    '******************************************************************************/
    Private Function SendMsgReceiveReply(ByVal txbuf() As Byte, ByVal txlen As Integer, ByVal rxbuf() As Byte, ByVal rxlen As Integer) As FieldType
        ' Any transport failure becomes COM_ERR. Otherwise a non-Ack reply is mapped through its
        ' field byte, so &HE5 yields VERIFY_ERR.
        Dim result As Integer = SendReceiveRes(txbuf, txlen, rxbuf, rxlen)
        If result <> 0 Then
            Return FieldType.COM_ERR
        End If

        If rxbuf(UpdaterResIndex.ResType) <> UpdaterResType.Ack Then
            Return CType(rxbuf(UpdaterResIndex.Field), FieldType)
        End If
        Return FieldType.NO_ERR
    End Function

    '******************************************************************************/
    '* Function Name  : SendReceiveRes                                              */
    '* Description    : Send A message to ISPUpdater.exe, Receive Status from it.   */
    '*                 and retry if "resend request" message is received           */
    '* Output         : txbuf	: Data to be sent                                   */
    '*                  rxbuf  : Received Data                                      */
    '* Return         : Result                                                      */
    '******************************************************************************/
    Private Function SendReceiveRes(ByVal txbuf() As Byte, ByVal txlen As Integer, ByVal rxbuf() As Byte, ByVal rxlen As Integer) As Integer
        ' Seeds the response type with ReqReSend so the exchange runs at least once. It repeats
        ' while the reply left in UpdateRxBuff, the buffer every caller passes as rxbuf, still
        ' requests a resend, and stops early on any transfer failure.
        UpdateRxBuff(UpdaterResIndex.ResType) = UpdaterResType.ReqReSend
        While UpdateRxBuff(UpdaterResIndex.ResType) = UpdaterResType.ReqReSend
            Dim result As Integer = SendReceiveResCore(txbuf, txlen, rxbuf, rxlen)
            If result <> 0 Then
                Return result
            End If
        End While
        Return 0
    End Function

    '*******************************************************************************
    '* Function Name  : StartRecord                                                 */
    '* Description    : Send Start Command to ISPUpdater.exe                        */
    '*                  and receive response from ISPUpdater.exe                    */
    '* Output         : rbuf : Start Command's Response                             */
    '* Return         : Result                                                      */
    '*******************************************************************************/
    Private Function StartRecord(ByVal src As UpdateSoftData, ByRef rbuf As Byte()) As Integer
        ' The start record carries 12 bytes: type, length, device type, a reserved byte, then
        ' big-endian start and end addresses. The checksum covers those 12 bytes, and 14 bytes are
        ' sent.
        Dim data_len As Byte = 12 'byte length(start rec : 12byte / data record : len(max58byte) )

        '---------------------------------------------------------------------------
        ' Send Command
        '---------------------------------------------------------------------------
        UpdateTxBuff(UpdaterMsgIndex.RecType) = UpdaterCmd.REC_TYPE_START
        UpdateTxBuff(UpdaterMsgIndex.RecLen) = data_len
        UpdateTxBuff(UpdaterMsgIndex.DevType) = &H0
        UpdateTxBuff(UpdaterMsgIndex.Reserve0) = &H0

        'Set StartAddress(big endian)
        Dim t(3) As Byte
        t = BitConverter.GetBytes(src.StartAdr).Reverse().ToArray()
        Array.Copy(t, 0, UpdateTxBuff, UpdaterMsgIndex.AddrStart, 4)

        'Set EndAddress(big endian)
        Dim endAdr As UInt32 = src.StartAdr + src.Bin.Count - 1
        Dim u(3) As Byte
        u = BitConverter.GetBytes(endAdr).Reverse().ToArray()
        Array.Copy(u, 0, UpdateTxBuff, UpdaterMsgIndex.AddrEnd, 4)

        UpdateTxBuff(UpdaterMsgIndex.Reserve1) = &H0
        UpdateTxBuff(UpdaterMsgIndex.StartSum) = UpdaterMsgCheckSum(UpdateTxBuff, data_len)

        Dim ret As FieldType = SendMsgReceiveReply(UpdateTxBuff, data_len + 2, UpdateRxBuff, 5)
        If ret <> FieldType.NO_ERR Then
            Return -1
        End If
        Return 0
    End Function

    Private Function DataRecord(ByVal src As UpdateSoftData, ByVal index As Integer, ByVal len As Integer, ByRef rbuf As Byte()) As Integer
        '---------------------------------------------------------------------------
        ' Send Command
        '---------------------------------------------------------------------------
        UpdateTxBuff(UpdaterMsgIndex.RecType) = UpdaterCmd.REC_TYPE_DATA
        ' RecLen is the data length plus 5. The frame holds the big-endian load address (start
        ' address plus index), the data copied from offset 6, and a checksum byte right after the
        ' data, so len + 7 bytes are sent.
        UpdateTxBuff(UpdaterMsgIndex.RecLen) = len + 5 'byte length(start rec : 12byte / data record : len(max58byte) )

        'Set offset address(big endian)
        Dim t(3) As Byte
        t = BitConverter.GetBytes(CUInt(src.StartAdr + index)).Reverse().ToArray()
        Array.Copy(t, 0, UpdateTxBuff, UpdaterMsgIndex.LoadAddr, 4)

        'Set data
        Array.Copy(src.Bin, index, UpdateTxBuff, 6, len)
        Dim data_len As Byte = len + 5
        UpdateTxBuff(6 + len) = UpdaterMsgCheckSum(UpdateTxBuff, data_len)

        Dim ret As FieldType = SendMsgReceiveReply(UpdateTxBuff, data_len + 2, UpdateRxBuff, 5)
        If ret <> FieldType.NO_ERR Then
            Return -1
        End If
        Return 0
    End Function
    Private Function EndRecord(ByRef rbuf As Byte()) As Integer

        '---------------------------------------------------------------------------
        ' Send Command
        '---------------------------------------------------------------------------
        UpdateTxBuff(UpdaterMsgIndex.RecType) = UpdaterCmd.REC_TYPE_END
        ' The end record has no address or data: type, length 2, a zero byte and the checksum,
        ' sent as 4 bytes.
        Dim data_len As Byte = 2 'byte length(start rec : 12byte / data record : len(max58byte) )
        UpdateTxBuff(UpdaterMsgIndex.RecLen) = data_len
        UpdateTxBuff(2) = &H0
        UpdateTxBuff(UpdaterMsgIndex.EndSum) = UpdaterMsgCheckSum(UpdateTxBuff, data_len)

        Dim ret As FieldType = SendMsgReceiveReply(UpdateTxBuff, data_len + 2, UpdateRxBuff, 5)
        If ret <> FieldType.NO_ERR Then
            Return -1
        End If
        Return 0
    End Function
    Private Function SendStartUpdate() As Integer
        Dim adrs As UInt32
        Dim rtn As Integer
        Dim rxCount As Integer
        Dim cleared As Boolean

        Try
            ' Prepare data to send
            adrs = 00000
            txbuf(0) = cmd_StartUpdate
            txbuf(1) = (adrs And &HFF000000) \ &H1000000
            txbuf(2) = (adrs And &HFF0000) \ 65536
            txbuf(3) = (adrs And &HFF00) \ 256
            txbuf(4) = adrs Mod 256

            With USB_Device(current_Target).USB_DevInfo
                ' Before the command is sent, the input pipe is cleared and then read once with a
                ' 2000 timeout. This drains any stale reply so the later UsbIn sees only the
                ' answer to this command. The return codes of these three calls are not checked.
                cleared = ClearPipe_WinUSB(.winUsbHandle, .cmd_InPipe)
            End With

            rxbuf(0) = &H0
            rxbuf(1) = &H0
            rxbuf(2) = &H0
            rxbuf(3) = &H0

            rtn = SetPipeTimeout_WinUSB(USB_Device(current_Target).USB_DevInfo, USB_Device(current_Target).USB_DevInfo.cmd_InPipe, 2000)
            rtn = Usb_RxBulk_WinUSB(USB_Device(current_Target).USB_DevInfo, USB_Device(current_Target).USB_DevInfo.cmd_InPipe, rxbuf, RESLEN, rxCount)
            rtn = SetPipeTimeout_WinUSB(USB_Device(current_Target).USB_DevInfo, USB_Device(current_Target).USB_DevInfo.cmd_InPipe, 0)

            If UsbOut(txbuf, 5) <> 0 Then
                Return -1
            End If

            If UsbIn(rxbuf, RESLEN) <> 0 Then
                Return -2
            End If

            ' Only &H06 counts as acceptance. &HFF shows the parameter-error box, and any other
            ' byte shows "boot ERROR 1". Return codes are -1 for a failed send, -2 for a failed
            ' receive and -3 for a rejected command.
            If rxbuf(0) <> &H6 Then
                If rxbuf(0) = &HFF Then
                    MsgBox("パラメータエラー", MsgBoxStyle.Exclamation, "boot ERRPR")
                Else
                    MsgBox("boot ERROR 1", MsgBoxStyle.Exclamation, "boot ERRPR")
                End If
                Return -3
            End If
            Return 0
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    Private Function SoftwareUpdate320() As Integer
        Dim rtn As Integer
        Dim src As UpdateSoftData
        Dim engRes As Integer
        Dim allLen As UInt32
        Dim index As UInt32
        Dim suc As Integer
        Dim tmp As Integer

        Try
            '----------send start command
            lblIndicator.Text = "Waiting bootloader..."
            Application.DoEvents()
            If gOpen <> -1 Then
                ' Opens the device only if no handle is open. A USBcheck result above 1 is treated
                ' as an open failure.
                If USBcheck() > 1 Then
                    Throw New Exception("USB open error.")
                End If
            End If

            If KOnly = False Then
                rtn = SendStartUpdate
                If rtn <> 0 Then
                    Throw New Exception("Start command error.")
                End If
            End If

            '-------------Load file and validate
            src = New UpdateSoftData
            rtn = CInt(MotToBinArray(FileNameMOT, src))
            If rtn <> 0 Then
                Throw New Exception("File error.")
            End If

            '-------------close handle
            If KOnly = False Then
                If gOpen = -1 Then
                    If UsbClose() <> 0 Then
                        Throw New Exception("USB close error.")
                    End If
                    gOpen = 0
                End If
            End If

            '-----------------------------------------------------------------------
            '------------------ update write data process --------------------------
            '-----------------------------------------------------------------------
            engRes = &HFF
            ' Retries reopening and the start record until StartRecord returns 0. Exceptions are
            ' swallowed and there is no retry limit, so the form stays in this loop, pumping UI
            ' messages, until the device accepts the start record.
            While engRes <> 0
                Try
                    OpenAnyHandles_WinUSB(tmp)
                    engRes = StartRecord(src, UpdateRxBuff)
                Catch e As Exception
                End Try
                System.Windows.Forms.Application.DoEvents()
            End While
            gOpen = -1

            allLen = src.Bin.Count
            index = 0
            lblIndicator.Text = "Erasing old software..."
            Application.DoEvents()

            Dim progress As UInt16 = 0
            Dim sIndicator As String = "Software Program : "
            Dim writeLen As Byte
            Dim cnt As Integer = 0
            ' Streams the image in records of at most 57 bytes. 1000 bytes give 17 full records
            ' (969 bytes) and a final one of 31. Any rejected record aborts the update through the
            ' exception handler.
            While allLen > 0
                If allLen > 57 Then
                    writeLen = 57
                Else
                    writeLen = CByte(allLen)
                End If

                rtn = DataRecord(src, index, writeLen, UpdateRxBuff)
                If rtn <> 0 Then
                    Throw New Exception("Data record error.")
                End If
                index += writeLen
                allLen -= writeLen
                progress = (CDbl(index) / src.Bin.Count) * 100
                ' The first three records skip the label update. After that the percentage is
                ' refreshed after every record.
                If cnt < 3 Then
                    cnt += 1
                    Continue While
                End If

                lblIndicator.Text = sIndicator & sRight("    " & CStr(progress), 3) & "%"
                Application.DoEvents()
            End While

            rtn = EndRecord(UpdateRxBuff)

            If rtn <> 0 Then
                Throw New Exception("End record error.")
            End If

            '----------- close handle -----------------------------------------------------------------
            If gOpen = -1 Then
                If UsbClose() <> 0 Then
                    Throw New Exception("USB close error.")
                End If
                gOpen = 0
            End If


            ProgressBar1.Value = 0
            ProgressBar1.Visible = False
            MsgBox("I.S.P-320 will reset automatically.")
            ' Every failure path raises an exception that lands in the handler below, so the
            ' return value is 0 only when the end record was acknowledged and the handle closed.
            suc = 0

        Catch ex As Exception
            MsgBox("Software update error." + vbCrLf + ex.Message)
            suc = 1
        End Try
        Return suc
    End Function


    Private Function getFilenameFirm() As engetFilenameFirmRes
        Dim rtn As engetFilenameFirmRes = engetFilenameFirmRes.UNKNOWN_ERR
        Dim filter As String = ""
        Dim curRev As UInt32
        ' Both branches search for the same pattern. Outside KOnly the device revision is parsed
        ' first, so a non-hex revision string raises here.
        If KOnly = True Then
            filter = "REVB*.rpd"
        Else
            curRev = Convert.ToUInt32(up_ISP_nowRev.Substring(0, 8), 16)
            filter = "REVB*.rpd"
        End If
        Dim files As String()
        files = Directory.GetFiles(PathLocal320, filter, SearchOption.AllDirectories)
        If files.Length < 1 Then
            Return engetFilenameFirmRes.NO_RDP_FILE
        End If
        ' Exchange sort by revision: each later file whose hex value (from ver, for example
        ' "B8001" for "REVB8001.rpd") is larger is swapped forward. files(0) ends as the highest
        ' revision. A name whose remainder is not hex raises from Convert.ToUInt32.
        For i As Integer = 0 To files.Length - 1
            Dim tmp As String = ver(files(i))
            For j As Integer = i + 1 To files.Length - 1
                Dim ver2 As String = ver(files(j))
                If laterRev(ver2, tmp) = True Then
                    Dim temp As String = files(i)
                    files(i) = files(j)
                    files(j) = temp
                    tmp = ver2
                End If
            Next
        Next
        FileNameFPGA = files(0)
        rtn = engetFilenameFirmRes.OK

        Return rtn
    End Function
    Private Function rev(ByVal str As String) As String
        Dim ret As String = str
        ret = Path.GetFileName(ret)
        ret = ret.Substring(0, ret.Length - 4)  ' Remove extension;
        ret = ret.Substring(3)                  ' Delete prefix;
        Return ret
    End Function

    Private Function laterRev(ByVal a As String, ByVal b As String) As Boolean
        Dim ret As Boolean = False
        ' Both names are parsed as hex and compared. Equal values return False, so no swap happens
        ' for ties.
        Dim numA As Integer = Convert.ToUInt32(a, 16)
        Dim numB As Integer = Convert.ToUInt32(b, 16)
        If numA > numB Then
            ret = True
        End If
        Return ret
    End Function
    Public Function HardwareUpdate() As Integer
        Dim flen_fpga As Int64
        Dim fpgaFile As New FileInfo(FileNameFPGA)
        flen_fpga = fpgaFile.Length

        ' From here on a failing statement is skipped instead of raising. Failures are caught only
        ' through the return codes and reply bytes checked below.
        On Error Resume Next

        Dim ret As Integer = 0

        Dim retw As Integer
        Dim nFile As Object
        Dim filelen As Int64
        '/** INITIALIZE **/
        Dim cnt_s As UInt32
        Dim tmp1 As UInt32
        Dim cnt As UInt32
        Dim i As UInt16
        Dim sum_cal As UInt32
        Dim psum As UInt16
        Dim kick_state As Byte

        Dim sIndicator As String
        Dim ProgressPercent As Integer

        ret = 0
        '----------------------------------------------------------------------------
        '     UART or USB SETUP
        '----------------------------------------------------------------------------
        If (gOpen <> -1) Then

            If USBcheck() > 1 Then
                ret = 1
                Return ret
            End If

        End If


        Call ClrBuf(MOTdat(0), 1024 * 1024, &HFF)

        ' Copies the whole revision file byte by byte into MOTdat, starting at index 0. The verify
        ' pass compares against this buffer.
        nFile = FreeFile()
        FileOpen(nFile, FileNameFPGA, OpenMode.Binary, OpenAccess.Read, OpenShare.LockRead)
        For filelen = 1 To flen_fpga
            FileGet(nFile, MOTdat(filelen - 1))
        Next

        FileClose(nFile)


        ' The start command carries the file length big-endian. A length of &H12345 is sent as 00
        ' 01 23 45. A reply of &H16 fails through the normal exit, while any other non-&H06 reply
        ' shows a message and leaves through the silent-close exit.
        txbuf(0) = cmd_StartFpgaUpdate
        txbuf(1) = (flen_fpga And &HFF000000UL) / &H1000000
        txbuf(2) = (flen_fpga And &HFF0000) / 65536
        txbuf(3) = ((flen_fpga And &HFF00) / 256) And &HFF
        txbuf(4) = flen_fpga Mod 256
        retw = UsbOut(txbuf, 5)
        If retw <> 0 Then ret = 1 : GoTo get_io_main_ng
        retw = UsbIn(rxbuf, RESLEN)
        If retw <> 0 Then ret = 1 : GoTo get_io_main_ng

        If (rxbuf(0) = &H16) Then '/*0x16*/
            ret = 1
            GoTo get_io_main_ng
        End If
        If (rxbuf(0) <> &H6) Then
            If (rxbuf(0) = &HFF) Then
                MsgBox("パラメータエラー", MsgBoxStyle.Exclamation, "boot ERRPR")
            Else
                MsgBox("boot ERROR 3", MsgBoxStyle.Exclamation, "boot ERRPR")
            End If
            ret = 1
            GoTo get_io_main_ng_nomsg
        End If

        '/***********************************************************************************/
        '//                        send data
        '/***********************************************************************************/
        cnt_s = 0
        filelen = 0
        cnt = 0
        sum_cal = 0
        ' Bytes are gathered into txbuf. A block is sent when 64 (&H40) bytes are collected or the
        ' file ends, so 130 bytes go as 64, 64 and 2. sum_cal keeps a running total of every byte
        ' for the final checksum.
        While True

            sIndicator = "Firmware Program : "
            ProgressPercent = (cnt_s * 100) / flen_fpga
            ' The programming pass fills progress bar values 0 to 8, and the verify pass fills 8
            ' to 16.
            ProgressBar1.Value = ((ProgressPercent * 8) / 100) 'Convert(0~100 => 0~8)

            lblIndicator.Text = sIndicator + sRight("    " + Convert.ToString(ProgressPercent), 3) + "%"
            Application.DoEvents()
            tmp1 = MOTdat(cnt_s)
            txbuf(filelen) = tmp1
            sum_cal = sum_cal + tmp1
            cnt = (cnt + tmp1) And &HFF
            cnt_s = cnt_s + 1
            filelen = filelen + 1

            If (filelen = &H40) Or (cnt_s >= flen_fpga) Then
                '/* for control by receiving bootup */
                txbuf2(0) = cmd_Data
                txbuf2(1) = 0
                txbuf2(2) = 0
                txbuf2(3) = filelen
                retw = UsbOut(txbuf2, 4)
                If retw <> 0 Then
                    MsgBox("transfer ERROR", MsgBoxStyle.Exclamation, "ERROR")
                    ret = 1
                    GoTo get_io_main_ng
                End If
                retw = UsbOut(txbuf, filelen)
                If retw <> 0 Then
                    MsgBox("transfer ERROR", MsgBoxStyle.Exclamation, "ERROR")
                    ret = 1
                    GoTo get_io_main_ng
                End If
                filelen = 0

                psum = (-cnt) And &HFF
                psum = psum + 1
                cnt = 0

                retw = UsbIn(rxbuf, RESLEN)
                If retw <> 0 Then
                    ret = 1
                    GoTo get_io_main_ng
                End If

                If (rxbuf(0) <> &H6) Then
                    MsgBox("transfer ERROR", MsgBoxStyle.Exclamation, "ERROR")
                    ret = 1
                    GoTo get_io_main_ng
                End If
            End If

            If (cnt_s >= flen_fpga) Then Exit While

        End While

        ProgressBar1.Value = 100 * 8 / 100

        sIndicator = "Firmware Program : "
        lblIndicator.Text = sIndicator + sRight("    " + Convert.ToString(100), 3) + "%"

        '/***********************************************************************************/
        '//                        send sum
        '/***********************************************************************************/

        sum_cal = (-sum_cal) And &HFFFF
        psum = sum_cal
        txbuf(0) = cmd_End
        txbuf(1) = (psum And &HFF)
        txbuf(2) = 0
        txbuf(3) = 0

        retw = UsbOut(txbuf, 4)
        If retw <> 0 Then
            ret = 1
            GoTo get_io_main_ng
        End If
        retw = UsbIn(rxbuf, RESLEN)
        If retw <> 0 Then
            ret = 1
            GoTo get_io_main_ng
        End If

        If (rxbuf(0) <> &H6) Then
            If (rxbuf(0) = &HFF) Then
                MsgBox("sum ERROR", MsgBoxStyle.Exclamation, "ERROR")
            Else
                MsgBox("boot ERROR 4", MsgBoxStyle.Exclamation, "ERROR")
            End If

            ret = 1
            GoTo get_io_main_ng
        End If

        System.Windows.Forms.Application.DoEvents()

        '/***********************************************************************************/
        '//                        Verify M95010
        '/***********************************************************************************/
        txbuf(0) = cmd_StartFpgaVerify
        ' The verify command repeats the length in the same big-endian layout. Its reply is read,
        ' but only the transfer result is checked.
        txbuf(1) = (flen_fpga And &HFF000000UL) / &H1000000
        txbuf(2) = (flen_fpga And &HFF0000) / 65536
        txbuf(3) = ((flen_fpga And &HFF00) / 256) And &HFF
        txbuf(4) = flen_fpga Mod 256
        retw = UsbOut(txbuf, 5)
        If retw <> 0 Then
            ret = 1
            GoTo get_io_main_ng
        End If

        retw = UsbIn(rxbuf, RESLEN)
        If retw <> 0 Then
            ret = 1
            GoTo get_io_main_ng
        End If


        cnt_s = 0
        psum = 0
        kick_state = 0
        Dim reclencnt As UInt32
        Dim stslencnt As UInt32

        txbuf(0) = 0
        txbuf(1) = 0
        txbuf(2) = 0
        txbuf(3) = 0
        ProgressBar1.Value = 8 * 8 / 100
        While True
            sIndicator = "Firmware Verify : "
            ProgressPercent = (cnt_s * 100) / flen_fpga
            ProgressBar1.Value = 8 + (((ProgressPercent * 8) / 100)) 'Convert(0~100 => 8~16)
            lblIndicator.Text = sIndicator + sRight("    " + Convert.ToString(ProgressPercent), 3) + "%"


            ' Each read returns a 64-byte chunk of device memory. Fewer than 5 bytes received
            ' counts as a failure.
            retw = UsbIn(rxbuf, &H40) 'IDLE or SUTAT
            If retw <> 0 Then
                ret = 1
                GoTo get_io_main_ng
            End If
            If (usb_data_count < 5) Then
                ret = 1
                GoTo get_io_main_ng
            End If
            ' Compares the chunk against MOTdat, remembering only the first mismatch (its file
            ' offset and position in the chunk). cnt_s still advances 64 per chunk, so the loop
            ' stays aligned to the file.
            For i = 1 To &H40
                ' compare
                If kick_state = 0 Then
                    If (rxbuf(i - 1) <> MOTdat(cnt_s)) Then
                        stslencnt = i
                        reclencnt = cnt_s
                        kick_state = 1
                    End If
                End If
                cnt_s = cnt_s + 1
            Next i

            ' A clean chunk is acknowledged with a 4-byte packet starting &H06 to request the next
            ' one. On a mismatch cmd_Abort is sent instead and verification stops.
            If (kick_state = 0) Then
                txbuf(0) = &H6
                retw = UsbOut(txbuf, 4)
                If retw <> 0 Then
                    ret = 1
                    GoTo get_io_main_ng
                End If
            Else
                txbuf(0) = cmd_Abort
                ret = 1
                retw = UsbOut(txbuf, 4)
                Exit While
            End If


            If cnt_s >= flen_fpga Then Exit While
        End While
        System.Windows.Forms.Application.DoEvents()

        If (kick_state = 1) Then
            ' Reports the first mismatching address as six hex digits, along with the file byte
            ' and the byte read back from the device.
            MsgBox("Verify Error  ADR:" + reclencnt.ToString("X6") + "h FILE=" + MOTdat(reclencnt).ToString("X2") + "h,ROM=" + rxbuf(stslencnt - 1).ToString("X2") + "h", MsgBoxStyle.OkOnly, "VERIFY ERR")

            ret = 1
        End If

' The success path also falls through here, so the handle is always closed before returning. A
' failed close turns the result into 1. The 50 ms pause follows the close.
get_io_main_ng:
        If gOpen = -1 Then
            If UsbClose() <> 0 Then
                MsgBox("Closing Handle in Fault", MsgBoxStyle.Exclamation, "CLOSE ERROR")
                ret = 1
            End If
            gOpen = 0
        End If
        System.Threading.Thread.Sleep(50)


        Return ret

' Reached only when the start command is rejected: the handle is closed without checking the
' result or showing a second message.
get_io_main_ng_nomsg:
        If (gOpen = -1) Then
            UsbClose()
            gOpen = 0
        End If
        Return ret

    End Function

    Private Sub version_ch_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles version_ch.Click
        enableCtrls(False)
        procUpdate(enMode.ShowVer)
        enableCtrls(True)
        Return
    End Sub

    ''' <summary>
    ''' Returns 0 on success, 1 on a transfer failure and 6 if the device cannot be opened. On
    ''' success, up_ISP_nowVer and up_ISP_nowRev are filled.
    ''' </summary>
    Public Function GetISPVER_REV(ByVal iHandleNum As Integer) As Integer
        Dim ret As Integer
        Dim errcode As Integer
        Dim i, j, cnt As Integer
        Dim data(18) As Byte

        ret = 0


        If gOpen <> -1 Then
            errcode = USBcheck()
            If errcode > 1 Then
                ret = 6
                GoTo GetISPVER_REV1
            End If

        End If

        txbuf(0) = cmd_GetVersion
        txbuf(1) = &H0
        txbuf(2) = &H0
        txbuf(3) = &H0

        Dim retw As Integer
        retw = UsbOut(txbuf, 4)
        ' A failed send marks the handle closed and resets both labels to their placeholder text.
        If retw <> 0 Then
            ret = 1
            gOpen = 0

            ispNowVersion.Text = "I.S.P-version"
            ispNowRev.Text = "REV: --------"

        Else

            retw = UsbIn(rxbuf, 1 + 26)

            If retw <> 0 Then
                ret = 1
            Else

                ' Bytes 0 to 16 of the 27-byte reply are the version, with a zero placed at index
                ' 17, and are decoded with code page 932.
                i = 0
                While i <= 16
                    data(i) = rxbuf(i)
                    i = i + 1
                End While

                data(i) = 0
                up_ISP_nowVer = System.Text.Encoding.GetEncoding(932).GetString(data)

                j = 0
                cnt = 1
                i = 18
                While i <= 25
                    ' If bytes 18 to 25 are all "F" (&H46), the revision becomes "00000000".
                    ' Otherwise bytes 18 to 26 are copied in and data(8) is zeroed. The decoded
                    ' string is 19 bytes long, so its tail keeps leftover version bytes, and
                    ' getVersetDLL and getFilenameFirm use only its first eight characters.
                    If rxbuf(i) <> &H46 Then cnt = 0
                    i = i + 1
                End While

                If cnt = 1 Then
                    data(0) = &H30
                    data(1) = &H30
                    data(2) = &H30
                    data(3) = &H30
                    data(4) = &H30
                    data(5) = &H30
                    data(6) = &H30
                    data(7) = &H30
                    data(8) = 0
                Else
                    i = 18
                    While i <= 26
                        data(j) = rxbuf(i)
                        j = (j + 1)
                        i = i + 1
                    End While

                    data(8) = 0
                End If

                up_ISP_nowRev = System.Text.Encoding.GetEncoding(932).GetString(data)
                ret = 0
            End If
        End If
GetISPVER_REV1:

        Return ret
    End Function

    Private Sub closeb_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

    Public Sub enableCtrls(ByVal enable As Boolean)
        ' Both start paths are switched together, so neither can begin while the other is running.
        version_ch.Enabled = enable
        btnStartUpdate.Enabled = enable
    End Sub

End Class
