' Stand-in for System.IO.Ports.SerialPort, compiled into MCp2200.exe when not on Windows: Mono's
' cannot serve (its ReceivedBytesThreshold setter throws and DataReceived is never raised). The
' port name is the "host:port" of the unit, which is reached over TCP. Only the members Form1 uses.
Imports System.ComponentModel
Imports System.Net.Sockets
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Class SerialPort
        Inherits Component

        Private m_Client As TcpClient
        Private ReadOnly m_Received As New List(Of Byte)

        Public Property PortName As String = "localhost:0"
        Public Property Encoding As Text.Encoding = Text.Encoding.ASCII
        Public Property ReceivedBytesThreshold As Integer = 1

        Public Event DataReceived(ByVal sender As Object, ByVal e As SerialDataReceivedEventArgs)

        Public Sub New(ByVal container As IContainer)
            container.Add(Me)
        End Sub

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return m_Client IsNot Nothing
            End Get
        End Property

        ''' <summary>Writes go straight to the socket, so nothing ever waits.</summary>
        Public ReadOnly Property BytesToWrite As Integer
            Get
                Return 0
            End Get
        End Property

        Public Sub Open()
            If IsOpen Then Throw New InvalidOperationException("The port is already open.")
            Dim intColon As Integer = PortName.LastIndexOf(":"c)
            m_Client = New TcpClient(PortName.Substring(0, intColon), CInt(PortName.Substring(intColon + 1)))
            DiscardInBuffer()
            Dim thrReader As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
            thrReader.Start(m_Client)
        End Sub

        Public Sub Close()
            If m_Client IsNot Nothing Then m_Client.Close()
            m_Client = Nothing
        End Sub

        Public Sub DiscardInBuffer()
            SyncLock m_Received
                m_Received.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Does nothing here, whereas the framework's DiscardOutBuffer clears the transmit buffer
        ''' and throws when the port is closed.
        ''' </summary>
        Public Sub DiscardOutBuffer()
        End Sub

        Public Sub Write(ByVal text As String)
            Dim bytData() As Byte = Encoding.GetBytes(text)
            ' On a closed port this throws NullReferenceException, where the framework's
            ' SerialPort throws InvalidOperationException.
            m_Client.GetStream().Write(bytData, 0, bytData.Length)
        End Sub

        Public Function ReadExisting() As String
            SyncLock m_Received
                Dim strData As String = Encoding.GetString(m_Received.ToArray())
                m_Received.Clear()
                Return strData
            End SyncLock
        End Function

        Private Sub ReadLoop(ByVal objClient As Object)
            Dim tcpClient As TcpClient = objClient
            Dim bytChunk(4095) As Byte
            Try
                Do
                    Dim intCount As Integer = tcpClient.GetStream().Read(bytChunk, 0, bytChunk.Length)
                    If intCount = 0 Then Exit Do
                    Dim blnRaise As Boolean
                    SyncLock m_Received
                        m_Received.AddRange(bytChunk.Take(intCount))
                        blnRaise = m_Received.Count >= ReceivedBytesThreshold
                    End SyncLock
                    ' Passes Nothing as the event arguments, whereas the framework always passes a
                    ' SerialDataReceivedEventArgs that gives the event type.
                    If blnRaise Then RaiseEvent DataReceived(Me, Nothing)
                Loop
            Catch ex As Exception
                ' Closed.
            End Try
        End Sub

    End Class

End Namespace
