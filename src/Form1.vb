' Configures a device over the serial port of a USB device found by vendor and product ID. Windows
' device-change messages reach WndProc, which calls CheckUSBDevice to rescan, record whether the
' device is present, point srlPort at its COM port and update the status label.
' RegisterDeviceNotifications must register the form's window handle before interface arrival and
' removal messages reach WndProc. WriteDateTime packs the current clock into a 13-byte frame and
' sends it through TransmitSerial, setting RxdNumBytes and ReceivedBytesThreshold first. The
' public arrays and fields hold settings tables for other members of the class to read and write.
Imports System.IO.Ports
Imports System.Management
Imports System.Runtime.InteropServices
Imports USBClassLibrary

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private gstrRxd As String = ""
    Private g_blnReceived As Boolean = False
    ''' <summary>
    ''' WriteDateTime uses this code page to turn its byte frame into text; a single-byte encoding
    ''' yields exactly one character per byte.
    ''' </summary>
    Public gstrEncoding As String = "Windows-1252"
    Public CRnl As String = Environment.NewLine
    Private g_blnLoopControl As Boolean = False

    Public g_bytNumberSelected As Byte = 0

    ''' <summary>
    ''' An upper bound of 8 gives each of these arrays nine entries, indexes 0 through 8.
    ''' </summary>
    Public g_strDTMFCodes(8) As String
    Public g_strPulseTime(8) As String
    Public g_bytOutputDisable(8) As Byte
    Public g_strDelayTime(8) As String
    Public g_bytOutputFunction As Byte = 0
    Public g_intInputFunction As Integer = 0
    Public g_bytInitState As Byte = 0

    Public g_strRepeateMessage(8) As String
    Public g_bytRepeateMessageDelay(8) As Byte
    Public g_bytWaitForInput(8) As Byte
    Public g_bytWaitForInputDelay(8) As Byte

    ''' <summary>
    ''' An upper bound of 4 gives five entries, unlike the nine-entry tables around it.
    ''' </summary>
    Public g_bytInputErrorMessage(4) As Byte
    Public g_strErrorMessage(8) As String
    Public g_bytActiveLevel As Byte = 0

    Public g_lstOutputView As ListView
    Public g_lstInputView As ListView
    Public g_dblTimer As Double

    ''' <summary>
    ''' Declared as a String, so the 7 that WriteDateTime assigns is stored as the text "7".
    ''' </summary>
    Public RxdNumBytes As String
    Public MyAutoUpdate As New AutoUpdate

    Public CommandLine As String
    Public WithEvents m_MediaConnectWatcher As ManagementEventWatcher

    ''' <summary>
    ''' CheckUSBDevice matches against this pair, so both must be set before the first scan.
    ''' </summary>
    Public MyDeviceVID As UInteger = &H4D8 'default values, change to match your device VID and PID
    Public MyDevicePID As UInteger = &HF268
    ''' <summary>
    ''' Set by each CheckUSBDevice scan; if the scan throws, it keeps its previous value.
    ''' </summary>
    Public MyUSBDeviceConnected As Boolean = False

    Private USBPort As USBClass

    Private ListOfUSBDeviceProperties As List(Of USBClass.DeviceProperties)

    Public Const DEVICE_NOTIFY_ALL_INTERFACE_CLASSES As Integer = &H4

    Public Const DEVICE_NOTIFY_WINDOW_HANDLE As Short = &H0

    ''' <summary>
    ''' Windows message and broadcast codes compared in WndProc; DBT_DEVTYP_DEVICEINTERFACE is also
    ''' written into the notification filter.
    ''' </summary>
    Const WM_POWERBROADCAST As Int32 = &H218
    Const PBT_APMSUSPEND As Int32 = &H4
    Const WM_DEVICECHANGE As Int32 = &H219
    Const DBT_DEVICEARRIVAL As Int32 = 32768
    Const DBT_DEVICEREMOVECOMPLETE As Int32 = 32772
    Const DBT_DEVTYP_VOLUME As Int32 = 2
    Const DBT_DEVTYP_DEVICEINTERFACE As Int32 = 5
    Const DBT_DEVTYP_HANDLE As Int32 = 6
    Const DBT_DEVTYP_OEM As Int32 = 0
    Const DBT_DEVTYP_PORT As Int32 = 3

    Private WithEvents txtNumeric As New DataGridViewTextBoxEditingControl
    Private WithEvents editingComboBox As ComboBox

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents DataGridViewOutput As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewInput As System.Windows.Forms.DataGridView
    Friend WithEvents mnuSupportSite As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents tss_UserPrompt As System.Windows.Forms.ToolStripStatusLabel
    Friend WithEvents clmOutput As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents clmInitState As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmFunction As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmPulseDurration As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmWaitForInput As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmMaxInputDelay As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmErrorMessage As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents clmDTMF As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Column2 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Column3 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Column4 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column5 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column6 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column7 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column8 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column9 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column10 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column11 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents Column12 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Column13 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents mnuSetDateTime As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tsb_toText As System.Windows.Forms.ToolStripButton

    Private Declare Sub ZeroMemory Lib "kernel32.dll" Alias "RtlZeroMemory" _
          (ByRef Destination As String, ByVal Length As Integer)

    ''' <summary>
    ''' SetLastError lets a failed registration's error code be read afterwards with
    ''' Marshal.GetLastWin32Error.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="RegisterDeviceNotification", SetLastError:=True)> _
    Public Shared Function RegisterDeviceNotification(ByVal IntPtr As IntPtr, ByVal NotificationFilter As IntPtr, ByVal Flags As Int32) As IntPtr
    End Function

    <DllImport("user32.dll", EntryPoint:="UnregisterDeviceNotification", CharSet:=CharSet.Auto)> _
    Public Shared Function UnregisterDeviceNotification(ByVal hHandle As IntPtr) As UInteger
    End Function

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Builds a DEV_BROADCAST_DEVICEINTERFACE filter in unmanaged memory and registers the form's
    ''' window handle with it. DEVICE_NOTIFY_ALL_INTERFACE_CLASSES makes Windows send interface
    ''' arrivals and removals for every interface class, whatever class the filter names.
    ''' </summary>
    Private Sub RegisterDeviceNotifications()
        Dim MyDeviceBroadcastDeviceInterface As New DEV_BROADCAST_DEVICEINTERFACE
        Dim MyDeviceBroadcastDeviceInterfaceSize As Integer = Marshal.SizeOf(MyDeviceBroadcastDeviceInterface)
        ' The API reads the size and type fields to interpret the filter, so the size must be the
        ' marshalled size of the structure.
        MyDeviceBroadcastDeviceInterface.dbcc_size = MyDeviceBroadcastDeviceInterfaceSize
        MyDeviceBroadcastDeviceInterface.dbcc_devicetype = DBT_DEVTYP_DEVICEINTERFACE
        Dim devBroadcastDeviceInterfaceBuffer As IntPtr = Nothing

        devBroadcastDeviceInterfaceBuffer = Marshal.AllocHGlobal(MyDeviceBroadcastDeviceInterfaceSize)
        Marshal.StructureToPtr(MyDeviceBroadcastDeviceInterface, devBroadcastDeviceInterfaceBuffer, True)

        RegisterDeviceNotification(Handle, devBroadcastDeviceInterfaceBuffer, DEVICE_NOTIFY_ALL_INTERFACE_CLASSES)
        Marshal.FreeHGlobal(devBroadcastDeviceInterfaceBuffer)
    End Sub

    Public Sub CheckUSBDevice()
        ' check whether the USB device with the given vendor ID / device ID is connected to the computer (Windows)
        ' this function is called upon plug-in / removal of a USB device (see WndProc function)

        Try
            ' When GetUSBDevice reports a match, the first entry in ListOfUSBDeviceProperties
            ' supplies the COM port name. With two matching devices attached, the first listed one
            ' wins.
            If USBClass.GetUSBDevice(MyDeviceVID, MyDevicePID, ListOfUSBDeviceProperties, True, 0UI) Then
                MyUSBDeviceConnected = True
                ' SerialPort throws if PortName changes while the port is open. The empty Catch
                ' then swallows it, leaving MyUSBDeviceConnected True but the status text
                ' unchanged.
                srlPort.PortName = ListOfUSBDeviceProperties(0).COMPort
                tsslStatus.Text = "Status: Connected"
            Else
                MyUSBDeviceConnected = False
                tsslStatus.Text = "Status: Disconnected"
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Any device-interface arrival or removal triggers a full rescan rather than an inspection of
    ''' which device changed, so CheckUSBDevice alone decides whether the device is present.
    ''' </summary>
    Protected Overrides Sub WndProc(ByRef M As Message)
        If M.Msg = WM_DEVICECHANGE Then
            Select Case M.WParam
                ' Offset 4 in the DEV_BROADCAST_HDR that LParam points to is dbch_devicetype,
                ' after the 4-byte dbch_size. Only interface notifications cause a rescan.
                Case DBT_DEVICEARRIVAL
                    ' A device has been connected to the system.
                    ' see http://msdn.microsoft.com/en-us/library/windows/desktop/aa363246%28v=vs.85%29.aspx
                    If Marshal.ReadInt32(M.LParam, 4) = DBT_DEVTYP_DEVICEINTERFACE Then
                        CheckUSBDevice() ' check whether this USB device is ours and start handling it
                    End If
                Case DBT_DEVICEREMOVECOMPLETE
                    ' device has been removed
                    If Marshal.ReadInt32(M.LParam, 4) = DBT_DEVTYP_DEVICEINTERFACE Then
                        CheckUSBDevice() ' we need to check whether this USB device was "our" device and close it down
                    End If
            End Select
        End If
        ' Every message, device change or not, is passed on so the base form keeps its normal
        ' handling.
        MyBase.WndProc(M)
    End Sub

    ''' <summary>
    ''' Returns True only when the reply from TransmitSerial equals Chr(1).
    ''' </summary>
    Public Function WriteDateTime() As Boolean
        Dim strCommand As String = ""
        Dim dtmCurrentDate As DateTime = Now
        Dim strTx As String = ""
        Dim i As Integer = 0
        Dim n As Integer
        ' Thirteen bytes, indexes 0 to 12: six fixed header bytes, then seconds, minutes, hours, a
        ' zero, day, month and the last two digits of the year.
        Dim strValue(12) As Byte
        Try

            ' Fixed positions: seconds at 0, minutes at 3, hours at 6, day at 9, month at 12 and
            ' the year at 15, with its last two digits at 17.
            strCommand = dtmCurrentDate.ToString("ss:mm:HH dd-MM-yyyy")

            For i = 0 To 2
                ' Reading two decimal digits as hex gives packed BCD. At 14:07:45 the fields "45",
                ' "07" and "14" become 0x45, 0x07 and 0x14, and the largest value, 0x59, still
                ' fits in a byte.
                n = CByte(Val("&h" & strCommand.Substring(i * 3, 2)))
                If i = 2 Then
                    If strCommand.Substring(9, 2) = "PM" Then n += 12
                End If
                strTx &= Chr(n)
                strValue(6 + i) = n

            Next
            strTx &= vbNullChar
            ' Byte 9 is always zero and sits between the hour and the day.
            strValue(9) = 0

            ' Loop values 3 and 4 read the day at 9 and the month at 12 into bytes 10 and 11. On
            ' 09-03 they give 0x09 and 0x03.
            For i = 3 To 4
                n = CByte(Val("&h" & strCommand.Substring(i * 3, 2)))

                strTx &= Chr(n)
                strValue(7 + i) = n
            Next

            ' For 2024 the substring is "24", giving 0x24 in the last byte.
            n = CByte(Val("&h" & strCommand.Substring(17, 2)))
            strTx &= Chr(n)
            strValue(12) = n

            ' These six leading bytes are the same on every call. The strTx built above is then
            ' replaced by decoding all thirteen bytes of strValue, so strValue is what is sent.
            strValue(0) = 153
            strValue(1) = 16
            strValue(2) = 7
            strValue(3) = 0
            strValue(4) = 0
            strValue(5) = 7

            ' hide null character from debugger
            strTx = System.Text.Encoding.GetEncoding(gstrEncoding).GetChars(strValue, 0, 13)

            ' A threshold of 1 makes the port raise DataReceived as soon as one byte arrives.
            srlPort.ReceivedBytesThreshold = 1
            RxdNumBytes = 7

            ' TransmitSerial receives the whole frame as one string, and its reply is compared
            ' with the single character Chr(1).
            If TransmitSerial(strTx) = Chr(1) Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            ' Exceptions from the conversions or from the transmit are not passed on; the caller
            ' only sees False.
            Return False
        End Try
    End Function

End Class
