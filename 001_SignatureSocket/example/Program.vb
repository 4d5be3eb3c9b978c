Imports System.Net.Sockets
Imports System.Text
Imports SignatureSocket

''' <summary>
''' Listens on the port given on the command line, prints each message, answers it, closes that
''' client and listens again.
''' </summary>
Module Program

    Private WithEvents m_Server As New cmpNETSocketServer

    Sub Main(ByVal args() As String)
        Dim iPort As Integer = CInt(args(0))
        If Not m_Server.bConnect(iPort) Then
            Console.WriteLine("Cannot listen on port " & iPort)
            Environment.Exit(1)
        End If
        m_Server.ListenForConnection()
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Private Sub m_Server_DataReceived(ByVal RecBuffer() As Byte, ByVal socketStream As NetworkStream, ByVal currentConnectedClient As TcpClient) Handles m_Server.DataReceived
        Dim sMessage As String = Encoding.Default.GetString(RecBuffer)
        Console.WriteLine("Received: " & sMessage)
        m_Server.iSend("OK " & sMessage, socketStream)
        m_Server.bClientClose(socketStream, currentConnectedClient)
        m_Server.ListenForConnection()
    End Sub

End Module
