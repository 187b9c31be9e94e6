Imports Microsoft.Win32.SafeHandles
Imports System.Runtime.InteropServices

Namespace WinUsbDemo
    ''' <summary>
    ''' Opens a device path and drives its bulk pipes through kernel32 and winusb.dll.
    ''' </summary>
    Friend NotInheritable Class WinUsbDevice

        ''' <summary>
        ''' These share and attribute flags are ORed together in GetDeviceHandle_64, so each is a
        ''' separate bit.
        ''' </summary>
        Friend Const FILE_SHARE_READ As Int32 = 1
        Friend Const FILE_SHARE_WRITE As Int32 = 2
        Friend Const FILE_ATTRIBUTE_NORMAL As Int32 = &H80
        Friend Const FILE_FLAG_OVERLAPPED As Int32 = &H40000000
        ''' <summary>
        ''' This is the policy type that SetPipeTimeout_64 passes to WinUsb_SetPipePolicy. The value
        ''' it sets is a UInt32 time in milliseconds.
        ''' </summary>
        Friend Const PIPE_TRANSFER_TIMEOUT As UInt32 = 3

        ''' <summary>
        ''' Members take 0 to 3 in declaration order, so Bulk is 2. The order must match the values
        ''' WinUSB writes into PipeType.
        ''' </summary>
        Friend Enum USBD_PIPE_TYPE
            UsbdPipeTypeControl
            UsbdPipeTypeIsochronous
            UsbdPipeTypeBulk
            UsbdPipeTypeInterrupt
        End Enum

        ' インターフェースディスクリプタ USB_INTERFACE_DESCRIPTOR構造体
        <StructLayout(LayoutKind.Sequential)> Friend Structure USB_INTERFACE_DESCRIPTOR
            ''' <summary>
            ''' Sequential layout keeps these nine bytes in the field order of the USB interface
            ''' descriptor that WinUsb_QueryInterfaceSettings fills. Only bNumEndpoints is read
            ''' here.
            ''' </summary>
            Friend bLength As Byte
            Friend bDescriptorType As Byte
            Friend bInterfaceNumber As Byte
            Friend bAlternateSetting As Byte
            Friend bNumEndpoints As Byte
            Friend bInterfaceClass As Byte
            Friend bInterfaceSubClass As Byte
            Friend bInterfaceProtocol As Byte
            Friend iInterface As Byte
        End Structure

        ' パイプ情報 WINUSB_PIPE_INFORMATION構造体
        <StructLayout(LayoutKind.Sequential)> Friend Structure WINUSB_PIPE_INFORMATION
            ''' <summary>
            ''' PipeType is marshalled as the enum's underlying Integer, so the fields after it
            ''' follow at their sequential offsets.
            ''' </summary>
            Friend PipeType As USBD_PIPE_TYPE
            Friend PipeId As Byte
            Friend MaximumPacketSize As UInt16
            Friend Interval As Byte
        End Structure

        ''' <summary>
        ''' Returns a SafeFileHandle, so a failed open is detected through IsInvalid.
        ''' </summary>
        <DllImport("kernel32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
        Private Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Int32, ByVal dwShareMode As Int32, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Int32, ByVal dwFlagsAndAttributes As Int32, ByVal hTemplateFile As IntPtr) As SafeFileHandle
        End Function
        <DllImport("kernel32.dll", SetLastError:=True)> _
        Private Shared Function CloseHandle(ByVal hObject As IntPtr) As Boolean
        End Function
        ''' <summary>
        ''' Fills InterfaceHandle by reference, and InitializeDevice_64 passes dev_info.winUsbHandle
        ''' directly.
        ''' </summary>
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_Initialize(ByVal DeviceHandle As SafeFileHandle, ByRef InterfaceHandle As IntPtr) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_QueryInterfaceSettings(ByVal InterfaceHandle As IntPtr, ByVal AlternateInterfaceNumber As Byte, ByRef UsbAltInterfaceDescriptor As USB_INTERFACE_DESCRIPTOR) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_QueryPipe(ByVal InterfaceHandle As IntPtr, ByVal AlternateInterfaceNumber As Byte, ByVal PipeIndex As Byte, ByRef PipeInformation As WINUSB_PIPE_INFORMATION) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_WritePipe(ByVal InterfaceHandle As IntPtr, ByVal PipeID As Byte, ByVal Buffer() As Byte, ByVal BufferLength As UInt32, ByRef LengthTransferred As UInt32, ByVal Overlapped As IntPtr) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_ReadPipe(ByVal InterfaceHandle As IntPtr, ByVal PipeID As Byte, ByVal Buffer() As Byte, ByVal BufferLength As UInt32, ByRef LengthTransferred As UInt32, ByVal Overlapped As IntPtr) As Boolean
        End Function
        ''' <summary>
        ''' Value is passed by reference, and ValueLength gives its size in bytes.
        ''' </summary>
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_SetPipePolicy(ByVal InterfaceHandle As IntPtr, ByVal PipeID As Byte, ByVal PolicyType As UInt32, ByVal ValueLength As UInt32, ByRef Value As UInt32) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_FlushPipe(ByVal InterfaceHandle As IntPtr, ByVal PipeID As Byte) As Boolean
        End Function
        <DllImport("winusb.dll", SetLastError:=True)> _
        Private Shared Function WinUsb_Free(ByVal InterfaceHandle As IntPtr) As Boolean
        End Function

        ' パス名からデバイスハンドルを取得する。失敗時は無効なハンドルを返す
        Friend Function GetDeviceHandle_64(ByVal devicePathName As String, ByRef deviceHandle As SafeFileHandle) As Boolean
            ' Asks for read and write access, shared for reading and writing, and opens only a
            ' path that already exists.
            deviceHandle = CreateFile(devicePathName, GENERIC_WRITE Or GENERIC_READ, FILE_SHARE_READ Or FILE_SHARE_WRITE, IntPtr.Zero, OPEN_EXISTING, FILE_ATTRIBUTE_NORMAL Or FILE_FLAG_OVERLAPPED, IntPtr.Zero)
            ' On failure, the invalid handle is still stored in deviceHandle for the caller.
            Return Not deviceHandle.IsInvalid
        End Function

        ' WinUSBを初期化し、バルクIN/OUTパイプを探す。0:成功 1:失敗
        Friend Function InitializeDevice_64(ByRef dev_info As devInfo) As Integer
            Dim ifaceDescriptor As USB_INTERFACE_DESCRIPTOR
            Dim pipeInfo As WINUSB_PIPE_INFORMATION
            ' Value 1 records a bulk IN pipe and value 2 a bulk OUT pipe. Both together give 3.
            Dim found As Integer = 0

            ' Both queries use alternate setting 0.
            If Not WinUsb_Initialize(dev_info.deviceHandle, dev_info.winUsbHandle) Then Return 1
            If Not WinUsb_QueryInterfaceSettings(dev_info.winUsbHandle, 0, ifaceDescriptor) Then Return 1
            ' An interface with no endpoints skips the loop and leaves found at 0, so the result
            ' is 1. With endpoints &H81 and &H02, found becomes 1 Or 2 = 3 and the result is 0.
            For i As Integer = 0 To ifaceDescriptor.bNumEndpoints - 1
                If WinUsb_QueryPipe(dev_info.winUsbHandle, 0, CByte(i), pipeInfo) _
                    AndAlso pipeInfo.PipeType = USBD_PIPE_TYPE.UsbdPipeTypeBulk Then
                    ' Bit 7 of a USB endpoint address marks the IN direction. If several bulk
                    ' pipes share a direction, the last one queried is kept.
                    If (pipeInfo.PipeId And &H80) <> 0 Then
                        dev_info.cmd_InPipe = pipeInfo.PipeId
                        found = found Or 1
                    Else
                        dev_info.cmd_OutPipe = pipeInfo.PipeId
                        found = found Or 2
                    End If
                End If
            Next
            Return If(found = 3, 0, 1)
        End Function

        ' バルク転送で送信する。0:成功 1:失敗
        Friend Function SendViaBulkTransfer(ByRef dev_info As devInfo, ByVal pipe As Byte, ByRef buf() As Byte, ByVal cnt As Integer) As Integer
            Dim written As UInt32
            ' A call that succeeds but writes fewer than cnt bytes also returns 1, so a partial
            ' write counts as failure.
            If Not WinUsb_WritePipe(dev_info.winUsbHandle, pipe, buf, CUInt(cnt), written, IntPtr.Zero) _
                OrElse written <> cnt Then
                Return 1
            End If
            Return 0
        End Function

        ' バルク転送で受信する。受信数はgetdataへ。0:成功 1:失敗(タイムアウトを含む)
        Friend Function ReadViaBulkTransfer(ByRef dev_info As devInfo, ByVal pipe As Byte, ByVal cnt As Integer, ByVal buf() As Byte, ByRef getdata As Integer) As Integer
            Dim read As UInt32
            ' There is no count check here, so a short read still returns 0 and getdata tells how
            ' much arrived. On failure, getdata keeps its earlier value.
            If Not WinUsb_ReadPipe(dev_info.winUsbHandle, pipe, buf, CUInt(cnt), read, IntPtr.Zero) Then
                Return 1
            End If
            getdata = CInt(read)
            Return 0
        End Function

        ' パイプのタイムアウト(ms)を設定する。0は無制限
        Friend Function SetPipeTimeout_64(ByVal dev_info As devInfo, ByVal pipe As Byte, ByVal value As UInteger) As Boolean
            ' 4 is the byte size of the UInt32 value, and a value of 0 turns the timeout off.
            Return WinUsb_SetPipePolicy(dev_info.winUsbHandle, pipe, PIPE_TRANSFER_TIMEOUT, 4, value)
        End Function

        ''' <summary>
        ''' Takes the raw interface handle rather than a devInfo, so any stored winUsbHandle can be
        ''' flushed.
        ''' </summary>
        Friend Function WinUsb_FlushPipe_64(ByVal InterfaceHandle As IntPtr, ByVal PipeID As Byte) As Boolean
            Return WinUsb_FlushPipe(InterfaceHandle, PipeID)
        End Function

        ' WinUSBとデバイスハンドルを閉じる。0:成功 1:失敗
        Friend Function CloseDeviceHandle_64(ByRef dev_info As devInfo) As Integer
            Dim ret As Integer = 0
            ' The WinUSB handle is freed before the file handle it was created from is closed.
            ' Zeroing it makes a second call skip this step.
            If dev_info.winUsbHandle <> IntPtr.Zero Then
                WinUsb_Free(dev_info.winUsbHandle)
                dev_info.winUsbHandle = IntPtr.Zero
            End If
            ' A missing, invalid or already closed handle is skipped, and the result then stays 0.
            If dev_info.deviceHandle IsNot Nothing AndAlso Not dev_info.deviceHandle.IsInvalid _
                AndAlso Not dev_info.deviceHandle.IsClosed Then
                ' Only a failing CloseHandle sets the result to 1.
                If Not CloseHandle(dev_info.deviceHandle.DangerousGetHandle()) Then ret = 1
                ' Marking the handle invalid stops the SafeFileHandle from closing the same raw
                ' handle again when it is released.
                dev_info.deviceHandle.SetHandleAsInvalid()
            End If
            Return ret
        End Function
    End Class
End Namespace
