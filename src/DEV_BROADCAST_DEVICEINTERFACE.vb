Imports System.Runtime.InteropServices

''' <summary>
''' The Win32 DEV_BROADCAST_DEVICEINTERFACE filter that RegisterDeviceNotifications hands to
''' RegisterDeviceNotification.
''' </summary>
<StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)> _
Public Structure DEV_BROADCAST_DEVICEINTERFACE
    Public dbcc_size As Integer
    Public dbcc_devicetype As Integer
    Public dbcc_reserved As Integer
    Public dbcc_classguid As Guid
    Public dbcc_name As Char
End Structure
