Imports Microsoft.Win32.SafeHandles

''' <summary>
''' An opened WinUSB device: its path, file handle, WinUSB interface handle and bulk pipes.
''' </summary>
Public Structure devInfo
    Public devicepathname As String
    Public deviceHandle As SafeFileHandle
    Public winUsbHandle As IntPtr
    Public cmd_InPipe As Byte
    Public cmd_OutPipe As Byte
End Structure

''' <summary>
''' One connected programmer.
''' </summary>
Public Structure Device
    Public USB_DevInfo As devInfo
End Structure

''' <summary>
''' What the confirm dialog is opened for.
''' </summary>
Public Enum enMode
    ConfirmUpgrade
    ShowVer
End Enum

''' <summary>
''' How the RPD file's version is checked. VerInfo's default value 0 selects Compare.
''' </summary>
Public Enum VER_INFO
    Compare = 0
End Enum

''' <summary>
''' The updater's user preferences, kept in My.Settings.UpDate.
''' </summary>
<Serializable()> _
Public Class clsUPDate
End Class
