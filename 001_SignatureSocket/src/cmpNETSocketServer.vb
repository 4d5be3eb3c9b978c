Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.IO

Public Class cmpNETSocketServer
    Inherits System.ComponentModel.Component

    ''' <summary>
    ''' Inside this class, the names AddressFamily and SocketType refer to these nested enums, not
    ''' the System.Net.Sockets types; AF_NS and AF_IPX share 6, and AF_ISO and AF_OSI share 7.
    ''' </summary>
    Public Enum AddressFamily
        ''' <summary>
        ''' Unspecified address family.
        ''' </summary>
        AF_UNSPEC = 0
        ''' <summary>
        ''' Local to host (pipes, portals).
        ''' </summary>
        AF_UNIX = 1
        ''' <summary>
        ''' IP version 4.
        ''' </summary>
        AF_INET = 2
        ''' <summary>
        ''' IMP link layer.
        ''' </summary>
        AF_IMPLINK = 3
        ''' <summary>
        ''' PUP Protocols (Xerox system).
        ''' </summary>
        AF_PUP = 4
        ''' <summary>
        ''' Mitre Corporation.
        ''' </summary>
        AF_CHAOS = 5
        ''' <summary>
        ''' XEROX NS protocol.
        ''' </summary>
        AF_NS = 6
        ''' <summary>
        ''' IPX protocols: IPX, SPX, etc.
        ''' </summary>
        AF_IPX = 6
        ''' <summary>
        ''' ISO protocols.
        ''' </summary>
        AF_ISO = 7
        ''' <summary>
        ''' OSI is ISO.
        ''' </summary>
        AF_OSI = 7
        ''' <summary>
        ''' European Computer Manufacturers.
        ''' </summary>
        AF_ECMA = 8
        ''' <summary>
        ''' Datakit protocols.
        ''' </summary>
        AF_DATAKIT = 9
        ''' <summary>
        ''' CCITT protocols, X.25 etc.
        ''' </summary>
        AF_CCITT = 10
        ''' <summary>
        ''' IBM SNA.
        ''' </summary>
        AF_SNA = 11
        ''' <summary>
        ''' DECnet.
        ''' </summary>
        AF_DECnet = 12
        ''' <summary>
        ''' Direct data link interface.
        ''' </summary>
        AF_DLI = 13
        ''' <summary>
        ''' LAT.
        ''' </summary>
        AF_LAT = 14
        ''' <summary>
        ''' NSC Hyperchannel.
        ''' </summary>
        AF_HYLINK = 15
        ''' <summary>
        ''' AppleTalk.
        ''' </summary>
        AF_APPLETALK = 16
        ''' <summary>
        ''' NetBios-style addresses.
        ''' </summary>
        AF_NETBIOS = 17
        ''' <summary>
        ''' VoiceView.
        ''' </summary>
        AF_VOICEVIEW = 18
        ''' <summary>
        ''' Protocols from Firefox.
        ''' </summary>
        AF_FIREFOX = 19
        ''' <summary>
        ''' Somebody is using this!.
        ''' </summary>
        AF_UNKNOWN1 = 20
        ''' <summary>
        ''' Banyan.
        ''' </summary>
        AF_BAN = 21
        ''' <summary>
        ''' Native ATM Services.
        ''' </summary>
        AF_ATM = 22
        ''' <summary>
        ''' Internetwork Version 6.
        ''' </summary>
        AF_INET6 = 23
        ''' <summary>
        ''' Microsoft Wolfpack.
        ''' </summary>
        AF_CLUSTER = 24
        ''' <summary>
        ''' IEEE 1284.4 WG AF.
        ''' </summary>
        AF_12844 = 25
        ''' <summary>
        ''' Maximum.
        ''' </summary>
        AF_MAX = 26
    End Enum

    Public Enum SocketType
        ''' <summary>
        ''' Support connections, usually via Streams.
        ''' </summary>
        SOCK_STREAM = 1
        ''' <summary>
        ''' Connectionless, usually via Datagrams.
        ''' </summary>
        SOCK_DGRAM = 2
        ''' <summary>
        ''' Raw protocols atop the network layer.
        ''' </summary>
        SOCK_RAW = 3
        ''' <summary>
        ''' Reliably Delivered Message.
        ''' </summary>
        SOCK_RDM = 4
        ''' <summary>
        ''' Sequenced, reliable, connection-based, datagrams with a fixed maximum length.
        ''' </summary>
        SOCK_SEQPACKET = 5
    End Enum

    Public Enum SocketProtocol
        ''' <summary>
        ''' Unspecified protocol.
        ''' </summary>
        IPPROTO_IP = 0
        ''' <summary>
        ''' ICMP. 
        ''' </summary>
        IPPROTO_ICMP = 1
        ''' <summary>
        ''' IGMP.
        ''' </summary>
        IPPROTO_IGMP = 2
        ''' <summary>
        ''' Gateway to Gateway Protocol.
        ''' </summary>
        IPPROTO_GGP = 3
        ''' <summary>
        ''' TCP.
        ''' </summary>
        IPPROTO_TCP = 6
        ''' <summary>
        ''' PUP.
        ''' </summary>
        IPPROTO_PUP = 12
        ''' <summary>
        ''' UDP.
        ''' </summary>
        IPPROTO_UDP = 17
        ''' <summary>
        ''' XNS Idp.
        ''' </summary>
        IPPROTO_IDP = 22
        ''' <summary>
        ''' Net Disk Proto (unofficial).
        ''' </summary>
        IPPROTO_ND = 77
        ''' <summary>
        ''' Raw IP Packet.
        ''' </summary>
        IPPROTO_RAW = 255
        ''' <summary>
        ''' Maximum.
        ''' </summary>
        IPPROTO_MAX = 256
    End Enum

    Private m_byteToReceive As Integer
    Private m_sRec As String


    ''' <summary>
    ''' Returned by iSend and iSendFile when there is no stream or file, as distinct from 0 for a
    ''' failed write.
    ''' </summary>
    Public Const SOCKET_ERROR As Short = -1

    '========INFO SOCKET
    Private WithEvents m_Socket As TcpListener
    Private m_bSilent As Boolean
    Private m_bIsListening As Boolean

    Public Delegate Sub DataReceivedEventHandler(ByVal RecBuffer() As Byte, ByVal socketStream As NetworkStream, ByVal currentConnectedClient As TcpClient)
    Public Event DataReceived As DataReceivedEventHandler

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If container IsNot Nothing Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New()

        'This call is required by the Component Designer.
        InitializeComponent()

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' The listener is stopped too, so the port is freed without a prior bSocketClose.
            If disposing Then bSocketClose()
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub
    Public Function bConnect(ByVal iPort As Integer, Optional ByVal bSilent As Boolean = True, Optional ByVal sIpAddr As String = Nothing) As Boolean

        Try
            m_bSilent = bSilent

            If sIpAddr Is Nothing Then
                m_Socket = New TcpListener(iPort)
            Else
                Try
                    Dim ip As Net.IPAddress = Net.IPAddress.Parse(sIpAddr)
                    m_Socket = New TcpListener(ip, iPort)

                Catch ex As Exception
                    ' The timestamp format has no year; the T is copied literally between
                    ' day/month and time.
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE CONNECT IPADD :" & ex.Message)
                    ' An unparsable address falls back to listening on every IPv4 interface, so
                    ' bConnect still returns True.
                    m_Socket = New TcpListener(iPort)

                End Try


            End If
            ' Start raises if the port is already bound, giving a False return.
            m_Socket.Start()

        Catch ex As Exception
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE CONNECT SOCKET :" & ex.Message)
            Return False
        End Try

        Return True

    End Function
    Public Function bIsConnected() As Boolean
        If m_Socket IsNot Nothing Then
            ' A listening socket is never Connected: it is bound from a successful bConnect until
            ' bSocketClose, which gives the listener a fresh unbound socket.
            Return m_Socket.Server.IsBound
        Else
            Return False
        End If

    End Function
    Public Function bIsListening() As Boolean
        Return m_bIsListening
    End Function
    Public Function bSocketClose() As Boolean
        Try
            If m_Socket IsNot Nothing Then
                m_Socket.Stop()
            End If
        Catch ex As Exception
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKETCLOSE :" & ex.Message)
            Return False
        End Try
        Return True

    End Function
    Public Function bClientClose(ByVal socketStream As NetworkStream, ByVal currentConnectedClient As TcpClient) As Boolean
        Try
            If m_Socket IsNot Nothing Then
                If currentConnectedClient IsNot Nothing Then

                    ' Closed even when the peer has already gone, so the handle is released.
                    socketStream.Close()
                    currentConnectedClient.Close()
                    ' The parameter is ByVal, so the caller's reference is unchanged.
                    currentConnectedClient = Nothing
                End If
            End If

        Catch ex As Exception
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET CLIENTCLOSE :" & ex.Message)
            Return False
        End Try
        Return True

    End Function
    Public Function iSend(ByVal sData As String, ByVal socketStream As NetworkStream) As Integer
        Dim iByteSend As Integer = 0
        ' sData must not be Nothing, because its Length is read before any check; the value
        ' returned is this character count, which can differ from the bytes written under
        ' Encoding.Default.
        Dim iBytesToSend As Integer = sData.Length
        If socketStream IsNot Nothing Then
            Dim b_data() As Byte = Encoding.Default.GetBytes(sData)

            If socketStream.CanWrite Then
                Try
                    Do
                        ' Writes in 4096-byte chunks with a 50 ms pause after each; for example,
                        ' 10000 bytes go out as 4096, 4096 and 1808, taking about 150 ms of sleep.
                        If (b_data.Length - iByteSend) > 4096 Then
                            socketStream.Write(b_data, iByteSend, 4096)
                            iByteSend += 4096

                        Else
                            socketStream.Write(b_data, iByteSend, b_data.Length - iByteSend)
                            iByteSend += (b_data.Length - iByteSend)
                        End If
                        System.Threading.Thread.Sleep(50)
                    Loop Until iByteSend >= b_data.Length

                    socketStream.Flush()
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " SOCKET SENT :" & iByteSend)
                Catch ex As Exception
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET WRITE :" & ex.Message)
                    Return 0
                End Try
            Else
                WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET NON PUO SCRIVERE")
                Return 0
            End If
            Return iBytesToSend
        Else
            Return SOCKET_ERROR
        End If

    End Function
    Public Function iSendFile(ByVal sPath As String, ByVal socketStream As NetworkStream) As Integer
        Dim iByteSend As Integer = 0
        Dim B_data() As Byte
        ' A missing file returns SOCKET_ERROR before the stream is examined.
        If File.Exists(sPath) Then
            B_data = File.ReadAllBytes(sPath)
        Else
            Return SOCKET_ERROR

        End If
        Dim iBytesToSend As Integer = B_data.Length
        If socketStream IsNot Nothing Then

            If socketStream.CanWrite Then
                Try
                    ' The whole file is read into memory and written in one call, so its size is
                    ' limited by available memory.
                    socketStream.Write(B_data, 0, B_data.Length)
                    ' This pause blocks the caller for 3 seconds on every file sent.
                    System.Threading.Thread.Sleep(3000)

                    socketStream.Flush()
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " SOCKET SENT :" & B_data.Length)
                Catch ex As Exception
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET WRITE :" & ex.Message)
                    Return 0
                End Try
            Else
                WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET NON PUO SCRIVERE")
                Return 0
            End If

            Return iBytesToSend

        Else
            Return SOCKET_ERROR
        End If

    End Function
    Public Function ListenForConnection() As Boolean
        ' The flag is set before the thread starts, so bIsListening is True as soon as this
        ' returns.
        m_bIsListening = True
        Try
            Dim t As New System.Threading.Thread(AddressOf Handle_ListenForConnection)
            ' As a background thread, it does not keep the process alive on exit.
            t.IsBackground = True
            t.Start()
        Catch ex As Exception
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE SOCKET AVVIO ASCOLTO CONNESSIONE :" & ex.Message)
            Return False
        End Try
        Return True
    End Function
    Private Sub Handle_ListenForConnection()

        ' The upper bound is 4096, so the buffer holds 4097 bytes.
        Dim byteBuffer(4096) As Byte
        Dim byteList As New Generic.List(Of Byte)
        Dim iBytesRead = -1
        Try
            Console.Write("Waiting for a connection... ")
            ' Accepts exactly one client per ListenForConnection call and blocks this thread until
            ' it arrives; call ListenForConnection again to serve the next client.
            Dim currentConnectedClient As TcpClient = m_Socket.AcceptTcpClient()
            Console.WriteLine("Connected!")
            Dim socketStream As NetworkStream = currentConnectedClient.GetStream()
            socketStream.ReadTimeout = 30000
            socketStream.WriteTimeout = 50000
            Dim iLen As Integer = 0
            Dim dtStart As DateTime = DateTime.Now
            Try
                iLen = 0
                dtStart = DateTime.Now
                Do
                    Array.Clear(byteBuffer, 0, byteBuffer.Length)
                    If (IsNothing(socketStream)) Or IsNothing(m_Socket) Then
                        Exit Do
                    End If
                    ' Reading stops once DataAvailable is false, so a message split across slow
                    ' packets may be delivered as separate bursts; a Read returning 0 when the
                    ' peer closes adds nothing and ends the loop.
                    iBytesRead = socketStream.Read(byteBuffer, 0, byteBuffer.Length)
                    iLen += iBytesRead
                    For idx As Integer = 0 To iBytesRead - 1
                        byteList.Add(byteBuffer(idx))
                    Next
                    ' The 15-second cap is checked only after Read returns, so a Read that blocks
                    ' can stretch a burst to the 30-second ReadTimeout, whose exception lands in
                    ' the catch below.
                    If DateDiff(DateInterval.Second, dtStart, DateTime.Now) > 15 Then
                        Exit Do
                    End If
                Loop While socketStream.DataAvailable
            Catch ex As Exception
                m_bIsListening = False
                WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE RICEZIONE DATI LISTEN CONNECTION :" & ex.Message)
            End Try

            ' The flag is cleared before the event so a handler can call Listen or
            ' ListenForConnection again and see a consistent state.
            m_bIsListening = False
            ' Raised on this background thread even after a read error, carrying whatever bytes
            ' arrived; UI handlers must marshal to their own thread.
            RaiseEvent DataReceived(byteList.ToArray(), socketStream, currentConnectedClient)

        Catch ex As Exception
            m_bIsListening = False
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE RICEZIONE DATI LISTEN CONNECTION :" & ex.Message)
        End Try
    End Sub
    Public Function Listen(ByVal socketStream As NetworkStream, ByVal currConnectedClient As TcpClient) As Boolean


        m_bIsListening = True
        Try
            Dim t As New System.Threading.Thread(Sub() Handle_Listen(socketStream, currConnectedClient))
            t.IsBackground = True
            t.Start()
        Catch ex As Exception
            WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE ASCOLTO :" & ex.Message)
            Return False
        End Try
        Return True
    End Function
    Private Sub Handle_Listen(ByVal socketStream As NetworkStream, ByVal currConnectedClient As TcpClient)
        Dim byteList As New Generic.List(Of Byte)
        Dim iBytesRead = -1
        If socketStream.CanRead Then
            Try
                Dim byteBuffer(4096) As Byte
                Try
                    Dim iLen As Integer = 0
                    Dim dtStart As DateTime = DateTime.Now
                    Do
                        Array.Clear(byteBuffer, 0, byteBuffer.Length)
                        If (IsNothing(socketStream)) Or IsNothing(m_Socket) Then
                            Exit Do
                        End If
                        iBytesRead = socketStream.Read(byteBuffer, 0, byteBuffer.Length)
                        iLen += iBytesRead
                        For idx As Integer = 0 To iBytesRead - 1
                            byteList.Add(byteBuffer(idx))
                        Next
                        If DateDiff(DateInterval.Second, dtStart, DateTime.Now) > 15 Then
                            Exit Do
                        End If
                    Loop While socketStream.DataAvailable Or iLen < m_byteToReceive

                Catch ex As Exception
                    m_bIsListening = False
                    WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE RICEZIONE DATI LISTEN :" & ex.Message)
                End Try

            Catch ex As Exception
                WriteLog(DateTime.Now.ToString("dd/MMTHH:mm:ss") & " ERRORE RICEZIONE DATI LISTEN :" & ex.Message)
                m_bIsListening = False
                ' Handlers must accept a Nothing buffer on this path.
                RaiseEvent DataReceived(Nothing, socketStream, currConnectedClient)
            End Try

        End If

        m_bIsListening = False
        ' Also raised with an empty array when the stream cannot be read.
        RaiseEvent DataReceived(byteList.ToArray(), socketStream, currConnectedClient)
    End Sub

    Public Function bClientIsConnected(ByVal currClient As TcpClient) As Boolean

        Try
            'add to check client is socketed
            If Not IsNothing(currClient) And Not IsNothing(currClient.Client) And currClient.Connected Then
                ' Poll with a zero timeout returns True both when data is waiting and when the
                ' peer has closed, so the peek below tells the two apart.
                If currClient.Client.Poll(0, SelectMode.SelectRead) Then
                    Dim checkConn(1) As Byte
                    ' Peek leaves any waiting byte in the socket for the next Read; a result of 0
                    ' means the remote side closed.
                    If currClient.Client.Receive(checkConn, SocketFlags.Peek) = 0 Then
                        Return False
                    Else
                        Return True
                    End If
                Else
                    Return True
                End If

            Else
                Return False
            End If
        Catch ex As Exception
            ' Any socket exception, including on a disposed client, is reported as disconnected.
            Return False
        End Try


    End Function

End Class
