Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

''' <summary>
''' Exercises the socket server over real loopback TCP connections, each on a free port picked per
''' test instance, which xUnit creates afresh for every test. The constructor routes every
''' DataReceived event into a blocking queue, so Accept can write from the client side and then wait
''' on the test thread for the handler's arguments. Tests then drive the server's send, listen and
''' close methods with the captured stream and client and check what the client reads back. Dispose
''' closes the listener after each test, and log checks compare the shared log file's text before
''' and after a call.
''' </summary>
Public Class cmpNETSocketServerTests
    Implements IDisposable

    ''' <summary>
    ''' One DataReceived event: the bytes, the stream and the client handed to the handler.
    ''' </summary>
    Private Class Received
        ''' <summary>
        ''' The buffer exactly as handed to the handler; tests decode it with Encoding.Default, the
        ''' same encoding Accept uses to write.
        ''' </summary>
        Public RecBuffer() As Byte
        Public socketStream As NetworkStream
        Public currentConnectedClient As TcpClient
    End Class

    Private ReadOnly m_Server As New cmpNETSocketServer
    ''' <summary>
    ''' Filled from the server's event threads and drained on the test thread; TryTake lets the test
    ''' wait with a timeout instead of polling.
    ''' </summary>
    Private ReadOnly m_qReceived As New BlockingCollection(Of Received)
    Private ReadOnly m_iPort As Integer = FreePort()
    ''' <summary>
    ''' Same folder and file name that modLog.WriteLog appends to, so tests can read what the server
    ''' logged.
    ''' </summary>
    Private ReadOnly m_sLogPath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SignatureSocket.log")

    Public Sub New()
        ' The handler only enqueues and returns, leaving the test thread to decide what to do with
        ' the stream and client.
        AddHandler m_Server.DataReceived, Sub(RecBuffer, socketStream, currentConnectedClient) m_qReceived.Add(New Received With {.RecBuffer = RecBuffer, .socketStream = socketStream, .currentConnectedClient = currentConnectedClient})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs even when a test fails midway, so the port is released; after
        ' bClientClose_And_bSocketClose_NoNewClientAfter this is a second bSocketClose call.
        m_Server.bSocketClose()
    End Sub

    ''' <summary>
    ''' Binding to port 0 makes the OS pick an unused port; it is read and the probe stopped so the
    ''' server can bind it next.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        FreePort = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
    End Function

    Private Function Connect() As TcpClient
        Dim client As New TcpClient("127.0.0.1", m_iPort)
        ' Ten-second read timeout keeps ReadAll and the Read in the close test from blocking
        ' forever if the server sends nothing.
        client.ReceiveTimeout = 10000
        Return client
    End Function

    Private Function ListenAndConnect() As TcpClient
        ' Result not checked here; if nothing is listening, Connect throws instead.
        m_Server.bConnect(m_iPort)
        m_Server.ListenForConnection()
        Return Connect()
    End Function

    ''' <summary>
    ''' Sends sMessage from the client and returns what DataReceived got.
    ''' </summary>
    Private Function Accept(ByVal client As TcpClient, ByVal sMessage As String) As Received
        Dim b_data() As Byte = Encoding.Default.GetBytes(sMessage)
        client.GetStream().Write(b_data, 0, b_data.Length)
        Dim rec As Received = Nothing
        ' Waits at most ten seconds for the handler to enqueue; on timeout the test fails with
        ' this message.
        Assert.True(m_qReceived.TryTake(rec, 10000), "DataReceived was not raised")
        Return rec
    End Function

    Private Shared Function ReadAll(ByVal client As TcpClient, ByVal iCount As Integer) As Byte()
        Dim byteList As New List(Of Byte)
        Dim byteBuffer(8191) As Byte
        ' Loops because TCP may split a 10000-byte reply across several reads; stops once iCount
        ' bytes are in or the peer closes and Read returns 0.
        Do While byteList.Count < iCount
            Dim num As Integer = client.GetStream().Read(byteBuffer, 0, byteBuffer.Length)
            If num = 0 Then Exit Do
            byteList.AddRange(byteBuffer.Take(num))
        Loop
        Return byteList.ToArray()
    End Function

    Private Function LogSince(ByVal lLength As Long) As String
        ' lLength is a character count taken earlier by LogLength, so the cut yields only the text
        ' appended since.
        Return File.ReadAllText(m_sLogPath).Substring(CInt(lLength))
    End Function

    Private Function LogLength() As Long
        ' Zero when the log doesn't exist yet, so a later LogSince returns the whole file.
        Return If(File.Exists(m_sLogPath), File.ReadAllText(m_sLogPath).Length, 0)
    End Function

    <Fact>
    Public Sub bConnect_ListensWithOrWithoutAnAddress()
        Assert.True(m_Server.bConnect(m_iPort))
        Assert.True(m_Server.bIsConnected())
        Connect().Close()

        Dim other As New cmpNETSocketServer
        Dim iPort As Integer = FreePort()
        ' Second server on another port with an explicit address; closed in Finally so its port is
        ' freed even if the connect throws.
        Assert.True(other.bConnect(iPort, True, "127.0.0.1"))
        Try
            Call New TcpClient("127.0.0.1", iPort).Close()
        Finally
            other.bSocketClose()
        End Try
    End Sub

    <Fact>
    Public Sub bConnect_UnparsableAddressStillListensAndTakenPortFails_BothLogged()
        Dim lLength As Long = LogLength()
        ' The test expects an unparsable address to still listen and accept, while an IPADD error
        ' line is logged.
        Assert.True(m_Server.bConnect(m_iPort, True, "not an address"))
        Connect().Close()
        Assert.Contains("ERRORE CONNECT IPADD", LogSince(lLength))

        lLength = LogLength()
        ' m_Server already holds this port, so a second server's bind fails, returns False and
        ' logs a socket error.
        Assert.False(New cmpNETSocketServer().bConnect(m_iPort))
        Assert.Contains("ERRORE CONNECT SOCKET", LogSince(lLength))
    End Sub

    <Fact>
    Public Sub ListenForConnection_HandsMessageStreamAndClientToDataReceived()
        m_Server.bConnect(m_iPort)
        Assert.True(m_Server.ListenForConnection())
        Using client As TcpClient = Connect()
            Dim rec As Received = Accept(client, "hello")
            Assert.Equal("hello", Encoding.Default.GetString(rec.RecBuffer))
            ' The server-side client's remote end point equals the test client's local one, so the
            ' event carries this exact connection.
            Assert.Equal(client.Client.LocalEndPoint, rec.currentConnectedClient.Client.RemoteEndPoint)
            Assert.Same(rec.currentConnectedClient.GetStream(), rec.socketStream)
        End Using
    End Sub

    <Fact>
    Public Sub iSend_LongReplyArrivesWhole_NoStreamIsSocketError()
        Using client As TcpClient = ListenAndConnect()
            Dim rec As Received = Accept(client, "ask")
            ' 5000 'a' plus 5000 'b' is 10000 single-byte characters, so iSend must report 10000,
            ' and the two halves show up any reordering.
            Dim sReply As String = New String("a"c, 5000) & New String("b"c, 5000)
            Assert.Equal(10000, m_Server.iSend(sReply, rec.socketStream))
            Assert.Equal(sReply, Encoding.Default.GetString(ReadAll(client, 10000)))
        End Using
        ' With no stream, iSend returns SOCKET_ERROR rather than throwing.
        Assert.Equal(CInt(cmpNETSocketServer.SOCKET_ERROR), m_Server.iSend("x", Nothing))
    End Sub

    <Fact>
    Public Sub iSendFile_FileBytesArrive_MissingFileIsSocketError()
        Dim sPath As String = Path.GetTempFileName()
        ' 6000 bytes cycling 0 to 250, so content isn't uniform and a misplaced chunk would fail
        ' the comparison.
        Dim fileBytes() As Byte = Enumerable.Range(0, 6000).Select(Function(i) CByte(i Mod 251)).ToArray()
        File.WriteAllBytes(sPath, fileBytes)
        Using client As TcpClient = ListenAndConnect()
            Dim rec As Received = Accept(client, "file")
            Assert.Equal(fileBytes.Length, m_Server.iSendFile(sPath, rec.socketStream))
            Assert.Equal(fileBytes, ReadAll(client, fileBytes.Length))
            File.Delete(sPath)
            ' Same open stream, but the file is gone, so iSendFile must return SOCKET_ERROR.
            Assert.Equal(CInt(cmpNETSocketServer.SOCKET_ERROR), m_Server.iSendFile(sPath, rec.socketStream))
        End Using
    End Sub

    <Fact>
    Public Sub Listen_ReadsTheNextMessageOfAConnectedClient()
        Using client As TcpClient = ListenAndConnect()
            Dim rec As Received = Accept(client, "first")
            ' Listen starts reading again on the already accepted client, so the second write
            ' raises DataReceived with the same TcpClient object.
            Assert.True(m_Server.Listen(rec.socketStream, rec.currentConnectedClient))
            Dim second As Received = Accept(client, "second")
            Assert.Equal("second", Encoding.Default.GetString(second.RecBuffer))
            Assert.Same(rec.currentConnectedClient, second.currentConnectedClient)
        End Using
    End Sub

    <Fact>
    Public Sub bClientIsConnected_TrueWhileOpen_FalseOnceClosed()
        Dim client As TcpClient = ListenAndConnect()
        Dim rec As Received = Accept(client, "here")
        Assert.True(m_Server.bClientIsConnected(rec.currentConnectedClient))
        client.Close()
        Dim sDate As DateTime = DateTime.Now
        ' The server sees the close only after it happens on the wire, so poll every 50 ms for up
        ' to five seconds before asserting.
        Do While m_Server.bClientIsConnected(rec.currentConnectedClient) AndAlso DateTime.Now - sDate < TimeSpan.FromSeconds(5)
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(m_Server.bClientIsConnected(rec.currentConnectedClient))
    End Sub

    <Fact>
    Public Sub bClientClose_And_bSocketClose_NoNewClientAfter()
        Using client As TcpClient = ListenAndConnect()
            Dim rec As Received = Accept(client, "bye")
            Assert.True(m_Server.bClientClose(rec.socketStream, rec.currentConnectedClient))
            ' Read returning 0 means the server closed its side of the connection.
            Assert.Equal(0, client.GetStream().Read(New Byte(9) {}, 0, 10))
        End Using
        Assert.True(m_Server.bSocketClose())
        Assert.False(m_Server.bIsConnected())
        ' With the listener closed nothing accepts on the port, so the TcpClient constructor
        ' throws SocketException.
        Assert.Throws(Of SocketException)(Function() Connect())
    End Sub

End Class
