' Stand-in for the TR-80 DTMF controller behind the USB-serial bridge: TR80Device IMAGE [PORT].
' It listens on localhost (PORT, or a free one), adds its line to the USB_DEVICES list (plugged in),
' serves one connection after another, and on a line or the end of its standard input removes its
' line (unplugged) and ends. IMAGE holds the settings memory (64 KiB) followed by the data memory
' (128 KiB); a missing file starts erased, and every write is saved to it at once.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module TR80Device

    Private Const SettingsSize As Integer = &H10000
    Private Const DataSize As Integer = &H20000

    Private m_Image() As Byte
    Private m_ImagePath As String

    Sub Main(ByVal args() As String)
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: TR80Device IMAGE [PORT]")
            Environment.Exit(2)
        End If
        m_ImagePath = args(0)
        m_Image = Enumerable.Repeat(CByte(&HFF), SettingsSize + DataSize).ToArray()
        If File.Exists(m_ImagePath) Then
            Dim bytFile() As Byte = File.ReadAllBytes(m_ImagePath)
            Array.Copy(bytFile, m_Image, Math.Min(bytFile.Length, m_Image.Length))
        End If

        Dim tcpListener As New TcpListener(IPAddress.Loopback, If(args.Length > 1, CInt(args(1)), 0))
        tcpListener.Start()
        Dim strLine As String = "04D8 F268 localhost:" & CType(tcpListener.LocalEndpoint, IPEndPoint).Port
        Dim thrServer As New Thread(Sub() Serve(tcpListener)) With {.IsBackground = True}
        thrServer.Start()
        SetDeviceLine(strLine, True)
        Console.WriteLine("plugged in: " & strLine)

        Console.ReadLine()
        SetDeviceLine(strLine, False)
        tcpListener.Stop()
        Console.WriteLine("unplugged")
    End Sub

    Private Sub SetDeviceLine(ByVal strLine As String, ByVal blnPlugged As Boolean)
        Dim strFile As String = Environment.GetEnvironmentVariable("USB_DEVICES")
        If String.IsNullOrEmpty(strFile) Then strFile = Path.Combine(Path.GetTempPath(), "usb-devices")
        Dim lstLines As New List(Of String)
        If File.Exists(strFile) Then lstLines.AddRange(File.ReadAllLines(strFile))
        lstLines.Remove(strLine)
        If blnPlugged Then lstLines.Add(strLine)
        File.WriteAllLines(strFile, lstLines)
    End Sub

    Private Sub Serve(ByVal tcpListener As TcpListener)
        Try
            Do
                Using tcpClient As TcpClient = tcpListener.AcceptTcpClient()
                    Try
                        Converse(tcpClient.GetStream())
                    Catch ex As IOException
                        ' The program closed the port.
                    End Try
                End Using
            Loop
        Catch ex As SocketException
            ' Unplugged.
        End Try
    End Sub

    ''' <summary>
    ''' Answers each whole request: 99 FF A2 A3 A4 N [N data bytes for FF = 10] CRC(2). Bytes
    ''' that do not start with 99 are boot loader traffic and get "U".
    ''' </summary>
    Private Sub Converse(ByVal stmPort As NetworkStream)
        Dim lstReceived As New List(Of Byte)
        Dim bytChunk(4095) As Byte
        Do
            Dim intCount As Integer = stmPort.Read(bytChunk, 0, bytChunk.Length)
            If intCount = 0 Then Exit Do
            lstReceived.AddRange(bytChunk.Take(intCount))
            If lstReceived(0) <> &H99 Then
                Console.WriteLine("boot loader: " & lstReceived.Count & " bytes")
                lstReceived.Clear()
                stmPort.WriteByte(Asc("U"))
                Continue Do
            End If
            If lstReceived.Count < 6 Then Continue Do
            Dim intLength As Integer = 6 + If(lstReceived(1) = &H10, lstReceived(5), 0) + 2
            If lstReceived.Count < intLength Then Continue Do

            Dim bytRequest() As Byte = lstReceived.Take(intLength).ToArray()
            lstReceived.RemoveRange(0, intLength)
            Dim bytAnswer() As Byte = Answer(bytRequest)
            If bytAnswer IsNot Nothing Then stmPort.Write(bytAnswer, 0, bytAnswer.Length)
        Loop
    End Sub

    Private Function Answer(ByVal bytRequest() As Byte) As Byte()
        Dim intLength As Integer = bytRequest.Length - 2
        Dim intCRC As Integer = CRC16(bytRequest, intLength)
        If bytRequest(intLength) <> (intCRC And &HFF) Or bytRequest(intLength + 1) <> (intCRC >> 8) Then
            Console.WriteLine("bad CRC, no answer")
            Return Nothing
        End If

        Dim bytFunction As Byte = bytRequest(1)
        Dim intAddress As Integer = (CInt(bytRequest(4)) << 16) Or (CInt(bytRequest(2)) << 8) Or bytRequest(3)
        Dim intCount As Integer = bytRequest(5)
        Dim bytData() As Byte
        Select Case bytFunction
            Case &H3
                bytData = Enumerable.Range(0, intCount).Select(Function(i) m_Image((intAddress + i) Mod SettingsSize)).ToArray()
            Case &H4
                bytData = Enumerable.Range(0, intCount).Select(Function(i) m_Image(SettingsSize + (intAddress + i) Mod DataSize)).ToArray()
            Case &H10
                For i As Integer = 0 To intCount - 1
                    m_Image((intAddress + i) Mod SettingsSize) = bytRequest(6 + i)
                Next
                File.WriteAllBytes(m_ImagePath, m_Image)
                bytData = {CByte(1)}
            Case Else
                Console.WriteLine("unknown function " & Hex(bytFunction) & ", no answer")
                Return Nothing
        End Select
        Console.WriteLine(Hex(bytFunction).PadLeft(2, "0"c) & " " & Hex(intAddress).PadLeft(5, "0"c) & " " & intCount)

        Dim lstAnswer As New List(Of Byte) From {&H99, bytFunction, 0, CByte(bytData.Length)}
        lstAnswer.AddRange(bytData)
        Dim intAnswerCRC As Integer = CRC16(lstAnswer.ToArray(), lstAnswer.Count)
        lstAnswer.Add(CByte(intAnswerCRC And &HFF))
        lstAnswer.Add(CByte(intAnswerCRC >> 8))
        Return lstAnswer.ToArray()
    End Function

    ''' <summary>CRC-16, polynomial 0xA001 (reflected), start 0xFFFF.</summary>
    Private Function CRC16(ByVal bytData() As Byte, ByVal intLength As Integer) As Integer
        Dim intCRC As Integer = &HFFFF
        For i As Integer = 0 To intLength - 1
            intCRC = intCRC Xor bytData(i)
            For j As Integer = 1 To 8
                intCRC = If((intCRC And 1) = 1, (intCRC >> 1) Xor &HA001, intCRC >> 1)
            Next
        Next
        Return intCRC
    End Function

End Module
