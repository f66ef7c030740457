' Stand-in for USBClassLibrary.USBClass, the USB device finder that the program is built against
' (not on NuGet). Its "bus" is a text file named by the environment variable USB_DEVICES (default:
' usb-devices in the temp folder), one line a device: "04D8 F268 localhost:PORT".
Imports System.IO
Imports System.Runtime.InteropServices

Namespace Global.USBClassLibrary

    Public Class USBClass

        Private Const WM_DEVICECHANGE As Integer = &H219
        Private Const DBT_DEVICEARRIVAL As Integer = &H8000
        Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
        Private Const DBT_DEVTYP_DEVICEINTERFACE As Integer = 5

        Private m_Watch As System.Threading.Timer
        Private m_Lines As New List(Of String)

        Public Class DeviceProperties
            Public COMPort As String
        End Class

        Private Shared Function DeviceLines() As List(Of String)
            Dim strFile As String = Environment.GetEnvironmentVariable("USB_DEVICES")
            If String.IsNullOrEmpty(strFile) Then strFile = Path.Combine(Path.GetTempPath(), "usb-devices")
            Try
                Return File.ReadAllLines(strFile).Select(Function(s) s.Trim()).Where(Function(s) s <> "").ToList()
            Catch ex As IOException
                Return New List(Of String)
            End Try
        End Function

        ''' <summary>
        ''' Fills the list with the devices of this VID and PID and says whether there was one.
        ''' </summary>
        Public Shared Function GetUSBDevice(ByVal VID As UInteger, ByVal PID As UInteger, ByRef ListOfDP As List(Of DeviceProperties), ByVal GetCOMPort As Boolean, Optional ByVal MI As UInteger = 0) As Boolean
            ListOfDP.Clear()
            For Each strLine As String In DeviceLines()
                Dim strField() As String = strLine.Split({" "c, vbTab}, StringSplitOptions.RemoveEmptyEntries)
                If strField.Length >= 3 AndAlso Convert.ToUInt32(strField(0), 16) = VID AndAlso Convert.ToUInt32(strField(1), 16) = PID Then
                    ListOfDP.Add(New DeviceProperties With {.COMPort = If(GetCOMPort, strField(2), Nothing)})
                End If
            Next
            Return ListOfDP.Count > 0
        End Function

        ''' <summary>
        ''' Watches the device list and sends the window WM_DEVICECHANGE for each device that comes or
        ''' goes, on the window's own thread.
        ''' </summary>
        Public Sub RegisterForDeviceChange(ByVal Register As Boolean, ByVal WindowHandle As IntPtr)
            If m_Watch IsNot Nothing Then m_Watch.Dispose()
            m_Watch = Nothing
            If Not Register Then Exit Sub
            Dim ctlWindow As Control = Control.FromHandle(WindowHandle)
            m_Lines = DeviceLines()
            m_Watch = New System.Threading.Timer(Sub() CheckDevices(ctlWindow), Nothing, 200, 200)
        End Sub

        Private Sub CheckDevices(ByVal ctlWindow As Control)
            Dim lstNow As List(Of String) = DeviceLines()
            Dim intArrived As Integer = lstNow.Except(m_Lines).Count()
            Dim intRemoved As Integer = m_Lines.Except(lstNow).Count()
            m_Lines = lstNow
            Try
                For i As Integer = 1 To intArrived
                    ctlWindow.BeginInvoke(Sub() SendDeviceChange(ctlWindow, DBT_DEVICEARRIVAL))
                Next
                For i As Integer = 1 To intRemoved
                    ctlWindow.BeginInvoke(Sub() SendDeviceChange(ctlWindow, DBT_DEVICEREMOVECOMPLETE))
                Next
            Catch ex As Exception
                ' The window is gone.
                RegisterForDeviceChange(False, IntPtr.Zero)
            End Try
        End Sub

        Private Shared Sub SendDeviceChange(ByVal ctlWindow As Control, ByVal intEvent As Integer)
            ' DEV_BROADCAST_HDR: dbch_size, dbch_devicetype, dbch_reserved.
            Dim ptrHeader As IntPtr = Marshal.AllocHGlobal(12)
            Try
                Marshal.WriteInt32(ptrHeader, 0, 12)
                Marshal.WriteInt32(ptrHeader, 4, DBT_DEVTYP_DEVICEINTERFACE)
                Marshal.WriteInt32(ptrHeader, 8, 0)
                Dim objArgs() As Object = {Message.Create(ctlWindow.Handle, WM_DEVICECHANGE, New IntPtr(intEvent), ptrHeader)}
                ctlWindow.GetType().GetMethod("WndProc", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(ctlWindow, objArgs)
            Finally
                Marshal.FreeHGlobal(ptrHeader)
            End Try
        End Sub

    End Class

End Namespace
