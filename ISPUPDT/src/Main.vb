' Starts a single-instance Windows Forms updater and supplies the module-level USB plumbing it
' uses to reach one WinUSB device. Main claims a named mutex so a second copy exits, then MainSub
' loads settings, sizes the shared buffers and runs frmUpDate320. Module1 holds shared state (the
' one-slot USB_Device table, current_Target, gOpen, number_of_ISP310 and the transfer buffers) and
' wraps WinUsbDemo.WinUsbDevice calls. Opening goes GUID2DevicePath, then Path2DevHandle, then
' InitializeWinUSBDevice, stopping at the first device that initializes; after that UsbOut, UsbIn
' and SendReceiveResCore talk to USB_Device(current_Target).
' DeviceManagement.FindDeviceFromGuid_64 enumerates the present interfaces of a GUID through
' SetupAPI and returns their distinct device paths.
Imports Microsoft.Win32.SafeHandles
Imports System.Threading
Imports System.Runtime.InteropServices

''' <summary>
''' Pairs a byte image (Bin) with the 32-bit start address it belongs at.
''' </summary>
Public Class UpdateSoftData
    Public Bin() As Byte
    Public StartAdr As UInt32
End Class

Public Class Main

    ''' <summary>
    ''' Windows Forms needs the UI thread in a single-threaded apartment for dialogs and similar
    ''' COM-based features.
    ''' </summary>
    <STAThread>
    Public Shared Sub Main()

        'アプリケーションが２重起動されていないか調べる 2005.06.28
        Dim MyMutex As String = "IspUpdater"
        ' The mutex is named, so every copy of the program opens the same one; it is created
        ' without initial ownership, so the WaitOne below decides who owns it.
        Dim hMutex As New Mutex(False, MyMutex)
        Dim mutexAcquired As Boolean = False
        Try
            Try
                ' A zero timeout makes this a non-blocking probe: it is True only when no other
                ' running copy holds the mutex.
                mutexAcquired = hMutex.WaitOne(0, False)
            Catch ex As Exception
                ' Any exception from the wait counts as ownership; an AbandonedMutexException,
                ' raised when an earlier holder exited without releasing, does grant ownership, so
                ' Finally must release it.
                mutexAcquired = True
            End Try

            ' A second copy shows the message and returns; its Finally still closes the handle.
            If Not mutexAcquired Then
                MsgBox("Already Program Running    ", MsgBoxStyle.OkOnly, "ERROR")
                Return
            End If

            ' Both calls must come before the first window is created;
            ' SetCompatibleTextRenderingDefault throws once a window exists.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)
            Call MainSub()

        Finally
            ' Released only when owned, since ReleaseMutex on a mutex this thread does not own
            ' throws.
            If mutexAcquired Then
                hMutex.ReleaseMutex()
            End If
            hMutex.Close()
        End Try

    End Sub

    Public Shared Sub MainSub()
        Try
            ' &H80000 is 524288 bytes, i.e. 512K, twice the 256K noted beside it.
            lSize = &H80000 '&h40000=256k

            ' The saved update settings replace the default clsUPDate only when present; otherwise
            ' the New instance created in Module1 stays.
            If My.Settings.UpDate Is Nothing = False Then
                currentUpdate = My.Settings.UpDate
            End If

            ' The firmware folder sits next to the running executable: an exe in D:\Tool gives
            ' D:\Tool\Firm320.
            PathLocal320 = System.IO.Path.GetDirectoryName _
                            (System.Reflection.Assembly.GetExecutingAssembly().Location) _
                            + "\Firm320"

            ' ReDim with upper bound &H100000 yields 1048577 bytes, indices 0 to &H100000.
            ReDim MOTdat(&H100000)
            Dim mainForm As frmUpDate320
            mainForm = New frmUpDate320
            ' Blocks until the main form closes, then disposes it; an exception thrown in this
            ' sequence ends the program after its message is shown.
            Application.Run(mainForm)
            mainForm.Dispose()

        Catch e As Exception
            MsgBox(e.Message)
        End Try
    End Sub

End Class


''' <summary>
''' Module-level members are shared by every caller: one device table, one current target index and
''' one set of transfer buffers, so open and close calls affect all users.
''' </summary>
Module Module1
    ' Win32 Constants
    Public Const ERROR_SEM_TIMEOUT As Integer = 121
    ''' <summary>
    ''' With a value of 1, USB_Device has exactly one slot (index 0), and the open routines keep
    ''' only the first device that initializes.
    ''' </summary>
    Public Const MAX_ISP310 As Byte = 1

    ' isp command (send to USIC)
    Public Const cmd_GetIndex As Byte = &H10
    Public Const cmd_Erase As Byte = &H20
    Public Const cmd_SetRTC As Byte = &H22
    Public Const cmd_StartTransPage1 As Byte = &H30
    Public Const cmd_StartTransPage2 As Byte = &H31
    Public Const cmd_VerifyOnPC As Byte = &H40
    Public Const cmd_VerifyOnIspOrTarget As Byte = &H42
    Public Const cmd_StartUpdate As Byte = &H55
    Public Const cmd_StartFpgaVerify As Byte = &H57
    Public Const cmd_StartFpgaUpdate As Byte = &H58
    Public Const cmd_Data As Byte = &H60
    Public Const cmd_StartThru1 As Byte = &H80
    Public Const cmd_StartThru2 As Byte = &H81
    Public Const cmd_ModelSerial As Byte = &HC0
    Public Const cmd_SetSerialNo As Byte = &HC1
    Public Const cmd_Abort As Byte = &HD0
    Public Const cmd_EraseAll As Byte = &HDE
    Public Const cmd_End As Byte = &HE0
    Public Const cmd_GetVersion As Byte = &HEE  '2006.12.15
    Public Const cmd_GetSetup As Byte = &HF2
    Public Const cmd_SetSetup As Byte = &HF4
    Public Const cmd_GetFatInfo As Byte = &HFA

    ' USB views
    Public number_of_ISP310 As Integer
    Public current_Target As Integer
    '''''WinUSB

    Public USB_Device(MAX_ISP310 - 1) As Device


    ''' <summary>
    ''' Each buffer is declared with upper bound 256, so it holds 257 bytes.
    ''' </summary>
    Public txbuf(256) As Byte
    Public txbuf2(256) As Byte
    Public rxbuf(256) As Byte
    ''' <summary>
    ''' Single shared instances of the WinUSB helpers used by every routine in this module.
    ''' </summary>
    Dim myDeviceManagement As New WinUsbDemo.DeviceManagement
    Dim myWinUSBDevice As New WinUsbDemo.WinUsbDevice

    Public Declare Function TestDLL Lib "VISP_200.DLL" () As Short

    Public Declare Function MakeBuf Lib "VISP_200.DLL" (ByRef buf As Byte, ByRef FileName As String, ByRef endadr As Integer, ByVal byte_type As Integer, ByRef lineno As Integer, ByVal lSize As Integer, ByVal OffSet As Integer, ByRef startadr As Long, ByVal rangeError As Short) As Short

    Public Declare Sub ClrBuf Lib "VISP_200.DLL" (ByRef buf As Byte, ByVal cnt As Integer, ByVal dat As Integer)

    Public Declare Function AutoDivide2 Lib "VISP_200.DLL" (ByRef buf0 As Byte, ByVal size0 As Integer, ByVal adr0 As Integer, ByVal siz0 As Integer, ByRef buf1 As Byte, ByVal size1 As Integer, ByVal adr1 As Integer, ByVal siz1 As Integer, ByRef buf2 As Byte, ByVal size2 As Integer, ByVal adr2 As Integer, ByVal siz2 As Integer, ByRef buf3 As Byte, ByVal size3 As Integer, ByVal adr3 As Integer, ByVal siz3 As Integer, ByRef buf4 As Byte, ByVal size4 As Integer, ByVal adr4 As Integer, ByVal siz4 As Integer, ByRef lineno As Integer, ByRef divnum As Integer, ByRef div_flg As Integer, ByVal dat As Integer) As Short

    ''' <summary>
    ''' Default update settings object; MainSub replaces it with the saved My.Settings value when
    ''' one exists.
    ''' </summary>
    Public currentUpdate As New clsUPDate
    Public VerInfo As Integer

    Public FileNameMOT As String
    Public FileNameFPGA As String

    Public lSize As Integer

    Public up_ISP_nowVer As String
    Public up_ISP_nowRev As String

    Public mypath As String

    Public Declare Function CreateFile Lib "Kernel32" Alias "CreateFileA" (ByRef lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As Integer, ByVal dwCreationDistribution As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As Integer

    Public Declare Function CloseHandle Lib "Kernel32" (ByVal hCommDev As Integer) As Integer

    Public Declare Function GetLastError Lib "Kernel32" () As Integer

    Public Declare Function WriteFile Lib "Kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToWrite As Integer, ByRef lpNumberOfBytesWritten As Integer, ByVal lpOverlapped As Integer) As Integer

    Public Declare Function ReadFile Lib "Kernel32" (ByVal hFile As Integer, ByRef lpBuffer As Byte, ByVal nNumberOfBytesToRead As Integer, ByRef lpNumberOfBytesRead As Integer, ByVal lpOverlapped As Integer) As Integer

    ' WinUSB Constants

    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const OPEN_EXISTING As Int16 = 3
    Public hDeviceHandle As Integer
    ''' <summary>
    ''' Open flag: OpenAnyHandles_WinUSB stores True, which becomes -1 in an Integer, and
    ''' CloseHandles_WinUSB stores 0.
    ''' </summary>
    Public gOpen As Integer
    Public Const INVALID_HANDLE_VALUE As Int16 = -1
    Public Const CTRL_EP As Int16 = 0
    Public Const WR_DATA As Int16 = 2 'BULK_IN_NONE_EP,       /* Bulk out, device currently does not support a bulk in endpoint. */
    Public Const RD_DATA As Int16 = 1 ' * Bulk in */
    Public Const RESLEN As Int16 = 4

    ''' <summary>
    ''' Byte count from the most recent UsbIn read, written by Usb_RxBulk_WinUSB through its getdata
    ''' argument.
    ''' </summary>
    Public usb_data_count As Integer
    Public DeviceNo As Int16
    Public DeviceName As String
    Public MOTdat() As Byte
    Public PathLocal320 As String

    'App any Device Read
    Public MOTmain() As Byte
    Public MOTmod() As Byte 'rev:autoⅡ
    Public WRmode As Short '0:READ 1:WRITE 2:MAIN 3:MOD 4:FPGA
    Public PGMStop As Short
    Private deviceNotificationHandle As IntPtr
    ''' <summary>
    ''' Device interface class GUID that GUID2DevicePath searches for.
    ''' </summary>
    Private Const WINUSB_DEMO_GUID_STRING As String = "{D3997AA5-2FB2-402E-8F8A-8D5AD4E78A80}"
    ''' <summary>
    ''' Returns the Boolean result of the helper's flush for the given pipe of an
    ''' already-initialized interface handle.
    ''' </summary>
    Function ClearPipe_WinUSB(ByVal InterfaceHandle As System.IntPtr, ByVal PipeID As Byte) As Boolean
        Return myWinUSBDevice.WinUsb_FlushPipe_64(InterfaceHandle, PipeID)

    End Function
    ''' <summary>
    ''' Closes the device in slot 0 and resets number_of_ISP310 and gOpen; On Error Resume Next
    ''' means a failing close never stops the reset.
    ''' </summary>
    Public Sub CloseHandles_WinUSB()

        Dim i As Integer
        Dim ret As Integer
        Dim close_count As Integer = 0

        'Ver5.0.0
        On Error Resume Next

        ' The early exit leaves gOpen untouched when no device is counted.
        If number_of_ISP310 = 0 Then Exit Sub
        ' Only slot 0 is visited, matching the single-slot table; a zero return is counted as a
        ' close, and close_count only ends the loop early.
        For i = 0 To 0
            ret = myWinUSBDevice.CloseDeviceHandle_64(USB_Device(i).USB_DevInfo)
            If ret = 0 Then
                close_count = close_count + 1
                If close_count > number_of_ISP310 - 1 Then
                    Exit For
                End If
            End If
        Next i

        ' clear
        number_of_ISP310 = 0
        gOpen = 0

    End Sub
    ''' <summary>
    ''' Closes one device and resets number_of_ISP310 to 0 whatever the close returns; the open
    ''' routines use it when a handle opened but initialization failed.
    ''' </summary>
    Public Sub CloseHandle_WinUSB(ByRef dev_info As devInfo)

        Dim ret As Integer

        'Ver5.0.0
        On Error Resume Next

        ret = myWinUSBDevice.CloseDeviceHandle_64(dev_info)

        ' clear
        number_of_ISP310 = 0

    End Sub
    ''' <summary>
    ''' Fills dmy_PathName with distinct device paths for the interface GUID and returns how many;
    ''' any error, including an array too small for all paths, returns 0. Callers pass arrays of 128
    ''' slots.
    ''' </summary>
    Private Function GUID2DevicePath(ByRef dmy_PathName() As String) As Integer

        'Ver5.0.0
        On Error GoTo err_L0

        Dim objGUID As Guid

        ' 指定されたGUIDを持つデバイスのパス名一覧を取得する
        objGUID = New Guid(WINUSB_DEMO_GUID_STRING)

        ' GUIDに対応するパス名を取得する
        Return myDeviceManagement.FindDeviceFromGuid_64(dmy_PathName, objGUID)

err_L0:
        Return 0
    End Function
    ''' <summary>
    ''' Result codes: 0 handle opened, 1 the helper gave an invalid handle, 10 an exception.
    ''' Validity is judged only from dev_handle; the helper's own return value is not consulted.
    ''' </summary>
    Private Function Path2DevHandle(ByVal pathname As String, ByRef dev_handle As SafeFileHandle) As Integer
        Dim ret As Integer

        'Ver5.0.0
        On Error GoTo err_L0

        ' パスからデバイスハンドルを取得する
        ret = myWinUSBDevice.GetDeviceHandle_64(pathname, dev_handle)
        If (dev_handle.IsInvalid) Then
            Return 1
        End If
        ' 取得したデバイスハンドルを返す
        Return 0

err_L0:
        Return 10
    End Function
    ''' <summary>
    ''' Returns 0 when the helper accepts the timeout and 1 when it refuses or throws; only the
    ''' exception path shows a message box.
    ''' </summary>
    Public Function SetPipeTimeout_WinUSB(ByVal dev_info As devInfo, ByVal pipe As Byte, ByVal value As UInteger) As Integer

        'Ver5.0.0
        On Error GoTo err_L0

        If Not myWinUSBDevice.SetPipeTimeout_64(dev_info, pipe, value) Then
            Return 1
        End If

        Return 0

err_L0:
        MsgBox("SetPipeTimeout_WinUSB ErrNo:" & Err.Number & ", " & Err.Description)
        Return 1
    End Function
    ''' <summary>
    ''' Returns 0 on success, 1 when the helper reports a nonzero code, 10 on an exception.
    ''' </summary>
    Private Function InitializeWinUSBDevice(ByRef dev_info As devInfo) As Integer
        Dim ret As Integer

        'Ver5.0.0
        On Error GoTo err_L0

        ret = myWinUSBDevice.InitializeDevice_64(dev_info)
        If ret <> 0 Then
            Return 1
        End If

        Return 0

err_L0:
        Return 10
    End Function

    ''' <summary>
    ''' Parses with CDate, which follows the current culture; text that does not parse yields a
    ''' fixed fallback date instead of an exception.
    ''' </summary>
    Private Function String2Date(ByVal str As String) As Date
        Try
            String2Date = CDate(str)

        Catch ex As Exception
            String2Date = CDate("2011/01/01 00:00:00")

        End Try

    End Function

    ''' <summary>
    ''' Returns 0 with found_device set when a device opened, 2 when no path matched the GUID, 3
    ''' when no path could be opened and initialized, 10 on an exception.
    ''' </summary>
    Public Function OpenAnyHandles_WinUSB(ByRef found_device As Integer) As Integer
        Dim ptr As New SafeFileHandle(New IntPtr(0), False)
        Dim dev_info As New devInfo
        Dim cnt, ret As Integer
        Dim path_name(127) As String
        Dim DeviceList(MAX_ISP310) As Device
        Dim i, c As Integer
        'Ver5.0.0
        On Error GoTo err_L0

        found_device = 0
        ' Existing handles are closed and slots cleared before the search, so a failed search
        ' leaves no stale device and current_Target at -1.
        CloseHandles_WinUSB()
        clr_USB_Device_WinUSB()

        ' GUIDに対応するパス名を取得する
        cnt = GUID2DevicePath(path_name)

        If cnt < 1 Then
            Return 2
        End If

        ' 取得したパス名をもとにデバイスを開く
        i = 0 : c = 0
        ' Paths whose handle cannot be opened are skipped; a handle that opens but fails
        ' initialization is closed before the next path is tried.
        For i = 0 To cnt - 1
            ret = Path2DevHandle(path_name(i), ptr)
            If ret <> 0 Then Continue For

            dev_info.devicepathname = path_name(i)
            dev_info.deviceHandle = ptr

            ret = InitializeWinUSBDevice(dev_info)
            If ret <> 0 Then
                CloseHandle_WinUSB(dev_info)
            Else
                ' After the first successful initialization c becomes 1 and the loop stops: with
                ' paths A and B both usable, only A is kept.
                DeviceList(c).USB_DevInfo = dev_info
                c = c + 1
                '複数接続させない 24ビット 2015/11/12
                If c > 0 Then Exit For
            End If
        Next i

        ' The shared table is filled only after the search; DeviceList has two slots but at most
        ' one is used.
        For i = 0 To c - 1
            USB_Device(i) = DeviceList(i)
        Next

        If c < 1 Then
            Return 3
        End If

        found_device = c

        number_of_ISP310 = found_device

        i = 0
        ' Slot 0 becomes the target of UsbOut and UsbIn.
        current_Target = 0
        ' True converts to -1 here, the value USBcheck compares with INVALID_HANDLE_VALUE to
        ' decide the device opened.
        gOpen = True  'VISPUSBのOPEN済みフラグ
        Return i

err_L0:
        MsgBox("OpenAnyHandles_WinUSB ErrNo:" & Err.Number & ", " & Err.Description)
        Return 10
    End Function

    ''' <summary>
    ''' Writes the first usable device into the caller's Device instead of the shared table; returns
    ''' 2 both when no path exists and when none initializes, and leaves gOpen and current_Target
    ''' unchanged. With no error handler, exceptions reach the caller.
    ''' </summary>
    Public Function OpenHandle_WinUSB(ByRef device As Device) As Integer
        Dim cnt, i, ret, found_device As Integer
        Dim ptr As New SafeFileHandle(New IntPtr(0), False)
        Dim dev_info As New devInfo
        Dim path_name(127) As String
        CloseHandles_WinUSB()
        ' GUIDに対応するパス名を取得する
        cnt = GUID2DevicePath(path_name)

        If cnt < 1 Then
            Return 2
        End If

        ' 取得したパス名をもとにデバイスを開く
        i = 0 : found_device = 0
        For i = 0 To cnt - 1
            ret = Path2DevHandle(path_name(i), ptr)
            If ret <> 0 Then Continue For

            dev_info.devicepathname = path_name(i)
            dev_info.deviceHandle = ptr

            ret = InitializeWinUSBDevice(dev_info)
            If ret <> 0 Then
                CloseHandle_WinUSB(dev_info)
            Else
                device.USB_DevInfo = dev_info
                found_device = found_device + 1
                Exit For
            End If
        Next i

        If found_device < 1 Then
            Return 2
        End If
        number_of_ISP310 = 1
        Return 0


    End Function

    ''' <summary>
    ''' Resets every slot to a fresh devInfo and sets current_Target to -1, so UsbOut and UsbIn
    ''' would index USB_Device(-1) and throw until an open sets it back to 0.
    ''' </summary>
    Public Function clr_USB_Device_WinUSB() As Integer

        Dim i As Byte
        Dim dev_info As New devInfo
        'Ver5.0.0
        On Error GoTo err_L0

        For i = 0 To MAX_ISP310 - 1
            USB_Device(i).USB_DevInfo = dev_info
        Next

        current_Target = -1

        Return 0

err_L0:
        current_Target = -1
        MsgBox("clr_USB_Device_64 ErrNo:" & Err.Number & ", " & Err.Description)
        Return 1
    End Function
    ''' <summary>
    ''' Sends cnt bytes of buf on the device's command OUT pipe; returns 0 only when the helper
    ''' reports 0, and 1 for any other result or an exception.
    ''' </summary>
    Public Function Usb_tx_cmd_WinUSB(ByRef dev_info As devInfo, ByRef buf() As Byte, ByRef cnt As Integer) As Integer
        Dim ret As Integer

        'Ver5.0.0
        On Error GoTo err_L0

        ret = myWinUSBDevice.SendViaBulkTransfer(dev_info, dev_info.cmd_OutPipe, buf, cnt)
        If ret <> 0 Then
            Return 1
        End If

        Return 0

err_L0:
        Return 1
    End Function
    ''' <summary>
    ''' Reads up to cnt bytes from Pipe into buf and passes the helper's code straight through, with
    ''' 10 for an exception; getdata receives the number of bytes read.
    ''' </summary>
    Public Function Usb_RxBulk_WinUSB(ByRef dev_info As devInfo, ByVal Pipe As Byte, ByVal buf() As Byte, ByVal cnt As Integer, ByRef getdata As Integer) As Integer
        Dim ret As Integer

        'Ver5.0.0
        On Error GoTo err_L0
        ret = myWinUSBDevice.ReadViaBulkTransfer(dev_info, Pipe, cnt, buf, getdata)
        Return ret

err_L0:
        Return 10
    End Function
    ' USB check and Device No.
    Public Function USBcheck() As Int16
        Dim i, j As Integer

        i = 0
        ' 接続チェック
        gOpen = &H0S     'Add 06.05.18 Ver415MK (Open after Close)

        ' gOpen was just forced to 0, which differs from -1, so the open is always attempted. On
        ' success gOpen becomes True, i.e. -1, and the next test falls through to return 0; on
        ' failure gOpen stays 0, so the message appears and 2 is returned.
        If gOpen <> INVALID_HANDLE_VALUE Then

            'USB device search (searh first found device)
            i = OpenAnyHandles_WinUSB(j)
        End If
        If gOpen <> INVALID_HANDLE_VALUE Then
            MsgBox("Taget Not Found", MsgBoxStyle.Exclamation, "DEVICE OPEN ERROR")
            Return &H2
        End If
        Return &H0
    End Function

    ''' <summary>
    ''' Returns the last iLength characters, or the whole string when iLength exceeds its length:
    ''' sRight("ABCDE", 2) gives "DE", sRight("AB", 5) gives "AB". A negative length makes Substring
    ''' throw.
    ''' </summary>
    Public Function sRight(ByVal stTarget As String, ByVal iLength As Integer) As String
        If iLength > stTarget.Length Then
            Return stTarget
        Else
            Return stTarget.Substring(stTarget.Length - iLength)
        End If
    End Function

    ''' <summary>
    ''' Returns the first iLength characters, or the whole string when iLength is longer:
    ''' sLeft("ABCDE", 2) gives "AB". A negative length makes Substring throw.
    ''' </summary>
    Public Function sLeft(ByVal stTarget As String, ByVal iLength As Integer) As String
        If iLength > stTarget.Length Then
            Return stTarget
        Else : Return stTarget.Substring(0, iLength)
        End If
    End Function

    ''' <summary>
    ''' Sends through the slot chosen by current_Target, so a successful open must come first; the
    ''' -1 left by clr_USB_Device_WinUSB throws.
    ''' </summary>
    Public Function UsbOut(ByRef buf() As Byte, ByRef cnt As Integer) As Integer
        Return Usb_tx_cmd_WinUSB(USB_Device(current_Target).USB_DevInfo, buf, cnt)
    End Function

    ''' <summary>
    ''' Reads on the current device's command IN pipe; the byte count received is left in
    ''' usb_data_count.
    ''' </summary>
    Public Function UsbIn(ByRef buf() As Byte, ByRef cnt As Short) As Integer
        Return Usb_RxBulk_WinUSB(USB_Device(current_Target).USB_DevInfo, USB_Device(current_Target).USB_DevInfo.cmd_InPipe, buf, cnt, usb_data_count)
    End Function

    Public Function UsbClose() As Integer
        CloseHandles_WinUSB()
        Return 0
    End Function

    ''' <summary>
    ''' A nonzero Integer counts as True in If, so any nonzero send result returns -1 and any
    ''' nonzero receive result returns -2; 0 means both succeeded. The receive runs only after a
    ''' successful send.
    ''' </summary>
    Public Function SendReceiveResCore(ByVal txbuf() As Byte, ByVal txlen As Integer, ByVal rxbuf() As Byte, ByVal rxlen As Integer) As Integer

        ' Send request
        If UsbOut(txbuf, txlen) Then
            Return -1
        End If

        ' Receive result
        If UsbIn(rxbuf, rxlen) Then
            Return -2
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Byte offsets into an updater message buffer. Several names share a value: Buf and RecType
    ''' are 0, RecLen, DevType and Reserve0 count on to 1, 2 and 3, so LoadAddr (2) and EndSum (3)
    ''' name the same positions as DevType and Reserve0.
    ''' </summary>
    Public Enum UpdaterMsgIndex
        Buf = 0
        RecType = 0
        RecLen
        DevType
        Reserve0
        AddrStart = 4
        AddrEnd = 8
        Reserve1 = 12
        StartSum = 13
        LoadAddr = 2
        EndSum = 3
    End Enum

    ''' <summary>
    ''' Byte offsets into a response buffer: ReqType 0, RecLen 1, ResType 2, Field 3, ResSum 4; Buf
    ''' is another name for offset 0.
    ''' </summary>
    Public Enum UpdaterResIndex
        Buf = 0
        ReqType = 0
        RecLen
        ResType
        Field
        ResSum = 4
    End Enum

End Module

Namespace WinUsbDemo
''' <summary>
''' Holds the SetupAPI and device-notification declarations plus the routine that turns an interface
''' GUID into device paths.
''' </summary>
Friend NotInheritable Class DeviceManagement


    ' WM_DEVICECHANGE message
    Friend Const DBT_DEVICEARRIVAL As Int32 = &H8000             ' デバイス検出通知
    Friend Const DBT_DEVICEREMOVECOMPLETE As Int32 = &H8004     ' デバイス削除通知
    Friend Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5     ' device interface class
    Friend Const DBT_DEVTYP_HANDLE As Int32 = 6     ' file system handle
    Friend Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Int32 = 4
    Friend Const DEVICE_NOTIFY_SERVICE_HANDLE As Int32 = 1
    Friend Const DEVICE_NOTIFY_WINDOW_HANDLE As Int32 = 0
    Friend Const WM_DEVICECHANGE As Integer = &H219


    ' Interface Device Argument
    Friend Const DIGCF_PRESENT As Int32 = 2
    Friend Const DIGCF_DEVICEINTERFACE As Int32 = &H10

    ' デバイス変更通知 DEV_BROADCAST_DEVICEINTERFACE構造体
    <StructLayout(LayoutKind.Sequential)> Friend Class DEV_BROADCAST_DEVICEINTERFACE
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        Friend dbcc_classguid As System.Guid
        Friend dbcc_name As Int16
    End Class

    ' デバイス変更通知 DEV_BROADCAST_DEVICEINTERFACE構造体
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Auto)> Friend Class DEV_BROADCAST_DEVICEINTERFACE_1
        Friend dbcc_size As Int32
        Friend dbcc_devicetype As Int32
        Friend dbcc_reserved As Int32
        ''' <summary>
        ''' Fixed-size arrays let the marshaller copy a 16-byte GUID and up to 255 name characters
        ''' inline; ByValArray needs SizeConst to know the length.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, ArraySubType:=UnmanagedType.U1, SizeConst:=16)> Friend dbcc_classguid() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=255)> Friend dbcc_name() As Char

    End Class

    ' デバイス変更通知 DEV_BROADCAST_HDR構造体
    <StructLayout(LayoutKind.Sequential)> Friend Class DEV_BROADCAST_HDR
        Friend dbch_size As Int32
        Friend dbch_devicetype As Int32
        Friend dbch_reserved As Int32
    End Class

    ' デバイス情報の構造体 SP_DEVICE_INTERFACE_DATA
    <StructLayout(LayoutKind.Sequential)> Friend Structure SP_DEVICE_INTERFACE_DATA
        ''' <summary>
        ''' cbSize must be set to this structure's marshalled size before each enumeration call, as
        ''' FindDeviceFromGuid_64 does.
        ''' </summary>
        Friend cbSize As Int32
        Friend InterfaceClassGuid As Guid
        Friend Flags As Int32
        Friend Reserved As IntPtr
    End Structure

    ' デバイスパス格納用の構造体 SP_DEVICE_INTERFACE_DETAIL_DATA
    <StructLayout(LayoutKind.Sequential)> Friend Structure SP_DEVICE_INTERFACE_DETAIL_DATA
        Friend cbSize As Int32
        Friend DevicePath As String
    End Structure
    ' デバイス情報の構造体 SP_DEVINFO_DATA
    Friend Structure SP_DEVINFO_DATA
        Friend cbSize As Int32
        Friend ClassGuid As Guid
        Friend DevInst As Int32
        Friend Reserved As Int32
    End Structure


    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function RegisterDeviceNotification(ByVal hRecipient As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function


    <DllImport("setupapi.dll", SetLastError:=True)> _
     Public Shared Function SetupDiCreateDeviceInfoList(ByRef ClassGuid As System.Guid, ByVal hwndParent As Int32) As Int32
    End Function
    <DllImport("setupapi.dll", SetLastError:=True)> _
    Public Shared Function SetupDiDestroyDeviceInfoList(ByVal DeviceInfoSet As IntPtr) As Int32
    End Function

    ' Enumerates the device interfaces that are contained in a device information set.
    <DllImport("setupapi.dll", SetLastError:=True)> _
 Public Shared Function SetupDiEnumDeviceInterfaces(ByVal DeviceInfoSet As IntPtr, ByVal DeviceInfoData As IntPtr, ByRef InterfaceClassGuid As Guid, ByVal MemberIndex As Int32, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA) As Boolean
    End Function

    ''' <summary>
    ''' Returns a device information set handle; FindDeviceFromGuid_64 releases it with
    ''' SetupDiDestroyDeviceInfoList.
    ''' </summary>
    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> Public Shared Function SetupDiGetClassDevs(ByRef ClassGuid As Guid, ByVal Enumerator As IntPtr, ByVal hwndParent As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function
    <DllImport("setupapi.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
      Public Shared Function SetupDiGetDeviceInterfaceDetail(ByVal DeviceInfoSet As IntPtr, ByRef DeviceInterfaceData As SP_DEVICE_INTERFACE_DATA, ByVal DeviceInterfaceDetailData As IntPtr, ByVal DeviceInterfaceDetailDataSize As Int32, ByRef RequiredSize As Int32, ByVal DeviceInfoData As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", SetLastError:=True)> _
    Public Shared Function UnregisterDeviceNotification(ByVal Handle As IntPtr) As Boolean
    End Function

    ' GUID から パス名を求める（繰り返し 64bit対応 2015/10/19）
    Friend Function FindDeviceFromGuid_64(ByRef pathname() As String, ByVal myGuid As System.Guid) As Integer

        ' Returns the number of distinct paths written to pathname; the array must have room for
        ' all of them, or the index error propagates through the rethrow.
        Dim bRet As Boolean
        Dim bEnd As Boolean
        Dim memberIndex As Int32
        Dim Detailbuffer, pdevInf As IntPtr
        Dim structObj As SP_DEVICE_INTERFACE_DATA
        Dim length As Int32
        Dim DeviceInfoSet As IntPtr
        Dim cnt As Int32
        Dim dmy_pathname As String

        ' DIGCF_PRESENT limits the set to devices currently connected; DIGCF_DEVICEINTERFACE makes
        ' the GUID an interface class rather than a setup class.
        Try
            ' GUIDに対応するデバイス情報を取得
            DeviceInfoSet = SetupDiGetClassDevs(myGuid, IntPtr.Zero, IntPtr.Zero, DIGCF_PRESENT Or DIGCF_DEVICEINTERFACE)
            memberIndex = 0 : cnt = 0
            While Not bEnd
                ' Reset before each call because the API checks cbSize and rejects a mismatched
                ' size.
                structObj.cbSize = Marshal.SizeOf(structObj)
                ' デバイス情報からインターフェースデータを取得
                bRet = SetupDiEnumDeviceInterfaces(DeviceInfoSet, IntPtr.Zero, myGuid, memberIndex, structObj)
                ' The loop ends at the first index that fails to enumerate: with two interfaces,
                ' indexes 0 and 1 succeed and 2 stops it.
                If Not bRet Then
                    ' エラー
                    bEnd = True
                    Exit While
                End If

                ' 取得されたデバイスインターフェースに関する情報の取得
                ' 第４引数IntPtr.Zero 第６引数は&H0でバッファサイズだけ取得する
                SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, structObj, IntPtr.Zero, 0, length, IntPtr.Zero)

                ' takeout
                Detailbuffer = Marshal.AllocHGlobal(length)
                ' The header's cbSize must match the native structure, not the buffer length: 8 in
                ' a 64-bit process, and in a 32-bit one 4 plus one character, giving 6 with 2-byte
                ' characters.
                Marshal.WriteInt32(Detailbuffer, IIf(IntPtr.Size = 4, 4 + Marshal.SystemDefaultCharSize, 8))

                ' interfaceから情報取得
                bRet = SetupDiGetDeviceInterfaceDetail(DeviceInfoSet, structObj, Detailbuffer, length, length, IntPtr.Zero)

                ' 変数を渡す
                pdevInf = New IntPtr((Detailbuffer.ToInt64 + 4))
                ' パス名を格納
                dmy_pathname = Marshal.PtrToStringAuto(pdevInf)

                ' The path text starts 4 bytes in, after the Int32 cbSize, and is read up to its
                ' terminating null. The first path is stored as is; later ones are checked against
                ' those already stored.
                If cnt < 1 Then
                    If dmy_pathname = "\\?\usb#vid_2801&pid_c005#5&33dc01fa&0&2#{86e9b3e3-6230-483c-80fc-668fb57fb306}" Then
                        dmy_pathname = "\\?\usb#vid_2801&pid_c005#5&33dc01fa&0&2#{86e9b3e3-6230-483c-80fc-668fb57fb306}"
                    End If
                    pathname(cnt) = dmy_pathname
                    cnt = cnt + 1
                Else
                    Dim i As Integer
                    Dim bDouble As Boolean = False
                    ' Linear scan: a path equal to an earlier one is dropped, so repeated entries
                    ' fill a single slot.
                    For i = 0 To cnt - 1
                        If pathname(i) = dmy_pathname Then
                            bDouble = True
                            Exit For
                        End If
                    Next

                    If Not bDouble Then
                        pathname(cnt) = dmy_pathname
                        cnt = cnt + 1
                    Else
                        bDouble = True
                    End If
                End If

                ' Freed on every pass because each interface may need a different buffer length.
                Marshal.FreeHGlobal(Detailbuffer)
                memberIndex += 1

            End While

            ' Releases the device information set once enumeration ends.
            SetupDiDestroyDeviceInfoList(DeviceInfoSet)
            Return cnt
        Catch ex2 As Exception
            ' Rethrow keeps the original stack trace; GUID2DevicePath's handler turns the
            ' exception into a count of 0.
            Throw

        End Try
    End Function

End Class
End Namespace
