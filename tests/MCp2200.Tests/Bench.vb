Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does, on a UI thread of its own, with the unit stand-in (TR80Device)
''' behind the USB and serial stand-ins. A timer on the UI thread answers the modal dialogs.
''' </summary>
Public Class Bench
    Implements IDisposable

    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "mcp2200-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly DevicesFile As String = Path.Combine(Folder, "usb-devices")
    Public ReadOnly ImageFile As String = Path.Combine(Folder, "unit.img")
    ''' <summary>"caption: text" of each message box shown.</summary>
    Public ReadOnly Boxes As New List(Of String)
    ''' <summary>The button that message boxes get.</summary>
    Public BoxAnswer As String = "OK"
    ''' <summary>The path typed into file dialogs; Nothing cancels them.</summary>
    Public FileAnswer As String
    Private ReadOnly m_UnitLog As New List(Of String)
    Private m_Unit As Object
    Private ReadOnly m_Later As New List(Of KeyValuePair(Of Func(Of Boolean), Action))

    Public Sub New()
        Directory.CreateDirectory(Folder)
        File.WriteAllText(DevicesFile, "")
        Environment.SetEnvironmentVariable("USB_DEVICES", DevicesFile)
    End Sub

    Public Shared Function ErasedImage() As Byte()
        Return Enumerable.Repeat(CByte(&HFF), &H30000).ToArray()
    End Function

    Public Shared Sub Put(ByVal image() As Byte, ByVal offset As Integer, ByVal ParamArray bytes() As Byte)
        bytes.CopyTo(image, offset)
    End Sub

    Public Function UnitLog() As List(Of String)
        SyncLock m_UnitLog
            Return m_UnitLog.ToList()
        End SyncLock
    End Function

    ''' <summary>Starts TR80Device on the image and waits until it is plugged in.</summary>
    Public Sub PlugUnit(ByVal image() As Byte)
        File.WriteAllBytes(ImageFile, image)
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TR80Device.exe") & """ """ & ImageFile & """") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' System.Diagnostics.Process also names MCp2200's own stand-in, so the real one is reached by reflection.
        m_Unit = GetType(ProcessStartInfo).Assembly.GetType("System.Diagnostics.Process").GetMethod("Start", {GetType(ProcessStartInfo)}).Invoke(Nothing, {start})
        Dim output As StreamReader = m_Unit.StandardOutput
        Dim reader As New Thread(Sub()
                                     Dim line As String = output.ReadLine()
                                     Do Until line Is Nothing
                                         SyncLock m_UnitLog
                                             m_UnitLog.Add(line)
                                         End SyncLock
                                         line = output.ReadLine()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        reader.Start()
        WaitFor(Function() UnitLog().Any(Function(l) l.StartsWith("plugged in")))
    End Sub

    Public Sub UnplugUnit()
        m_Unit.StandardInput.Close()
        m_Unit.WaitForExit(10000)
        m_Unit = Nothing
    End Sub

    ''' <summary>A unit that takes the connection and never answers.</summary>
    Public Function PlugMuteUnit() As TcpListener
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        File.WriteAllText(DevicesFile, "04D8 F268 localhost:" & CType(listener.LocalEndpoint, IPEndPoint).Port)
        Return listener
    End Function

    ''' <summary>A unit that gives each request (its first six bytes) to the test, which answers it or, with Nothing, does not.</summary>
    Public Function PlugScriptedUnit(ByVal answer As Func(Of Byte(), Byte())) As TcpListener
        Dim listener As TcpListener = PlugMuteUnit()
        Dim server As New Thread(Sub()
                                     Do
                                         Try
                                             Using client As TcpClient = listener.AcceptTcpClient()
                                                 Dim stream As NetworkStream = client.GetStream()
                                                 Dim request As New List(Of Byte)
                                                 Dim value As Integer = stream.ReadByte()
                                                 Do Until value < 0
                                                     request.Add(CByte(value))
                                                     If request.Count >= 8 AndAlso request.Count = 8 + If(request(1) = &H10, request(5), 0) Then
                                                         Dim reply() As Byte = answer(request.Take(6).ToArray())
                                                         If reply IsNot Nothing Then stream.Write(reply, 0, reply.Length)
                                                         request.Clear()
                                                     End If
                                                     value = stream.ReadByte()
                                                 Loop
                                             End Using
                                         Catch ex As IOException
                                             ' The program closed the port.
                                         Catch ex As Exception
                                             Exit Do
                                         End Try
                                     Loop
                                 End Sub) With {.IsBackground = True}
        server.Start()
        Return listener
    End Function

    ''' <summary>The unit's answer to a request: 99, the function, 00, the length, the data and a CRC that Form1 does not check.</summary>
    Public Shared Function Reply(ByVal request() As Byte, ByVal ParamArray data() As Byte) As Byte()
        Return New Byte() {&H99, request(1), 0, CByte(data.Length)}.Concat(data).Concat(New Byte(1) {}).ToArray()
    End Function

    Public Function Image() As Byte()
        Return File.ReadAllBytes(ImageFile)
    End Function

    ''' <summary>Runs the test on a new UI thread with a shown Form1, then closes it.</summary>
    Public Sub Run(ByVal test As Action(Of MCp2200.Form1))
        Dim failure As Exception = Nothing
        Dim ui As New Thread(Sub()
                                 Dim form As New MCp2200.Form1()
                                 Dim answerer As New System.Windows.Forms.Timer With {.Interval = 100}
                                 AddHandler answerer.Tick, Sub() Answer(form)
                                 answerer.Start()
                                 Try
                                     form.Show()
                                     test(form)
                                 Catch ex As Exception
                                     failure = ex
                                 Finally
                                     answerer.Stop()
                                     form.Close()
                                 End Try
                             End Sub)
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ui.Join()
        If failure IsNot Nothing Then Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(failure).Throw()
    End Sub

    ''' <summary>Does the action on the UI thread once the condition holds (during a click that loops).</summary>
    Public Sub Later(ByVal condition As Func(Of Boolean), ByVal action As Action)
        m_Later.Add(New KeyValuePair(Of Func(Of Boolean), Action)(condition, action))
    End Sub

    ''' <summary>Lets the UI thread run until the condition holds, for at most ten seconds.</summary>
    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(10)
        Do Until condition() OrElse Now > deadline
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    Private Sub Answer(ByVal form As Form)
        For Each pending In m_Later.Where(Function(p) p.Key.Invoke()).ToList()
            m_Later.Remove(pending)
            pending.Value.Invoke()
        Next
        For Each dialog As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form AndAlso f.Visible).ToList()
            Dim buttons = dialog.Controls.OfType(Of Button)().ToList()
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
            Dim choice As String
            If text IsNot Nothing Then
                Boxes.Add(dialog.Text & ": " & CStr(text.GetValue(dialog)))
                choice = BoxAnswer
            ElseIf FileAnswer Is Nothing Then
                choice = "Cancel"
            Else
                dialog.Controls.OfType(Of ComboBox)().First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.DropDownStyle = ComboBoxStyle.DropDown).Text = FileAnswer
                choice = If(buttons.Any(Function(b) b.Text = "Save"), "Save", "Open")
            End If
            buttons.First(Function(b) b.Text.Replace("&", "") = choice).PerformClick()
        Next
    End Sub

    ''' <summary>Raises a control's event as its own input handling does (OnKeyPress and the like).</summary>
    Public Shared Sub Raise(ByVal target As Object, ByVal method As String, ByVal ParamArray args() As Object)
        Dim types() As Type = args.Select(Function(a) a.GetType()).ToArray()
        target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, types, Nothing).Invoke(target, args)
    End Sub

    ''' <summary>Each row of a grid as its cell values joined by "|".</summary>
    Public Shared Function Rows(ByVal grid As DataGridView) As String()
        Return grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) String.Join("|", r.Cells.Cast(Of DataGridViewCell).Select(Function(c) CStr(c.Value)))).ToArray()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If m_Unit IsNot Nothing Then UnplugUnit()
        Directory.Delete(Folder, True)
    End Sub

End Class
