Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Plain TCP twin of TCPClientSSL (master server and TETRA control links): the same members
''' over the NetworkStream, without SslStream.
''' </summary>
Public Class TCPClientAHK

    Private Client As TcpClient
    Private ClientStream As NetworkStream
    ''' <summary>
    ''' A 32768-byte buffer reused by every read, so one ReceivedData carries at most that many
    ''' bytes, and a message may be split across events or share one with the next.
    ''' </summary>
    Private byteResponse(32767) As Byte
    Private SendLock As New Object
    Public IsConnected As Boolean = False
    Public WebSocketStarted As Boolean = False

    Public Event Connected(ByVal IP As String, ByVal Port As Integer)
    Public Event Disconnected(ByVal Why As String)
    Public Event ReceivedData(ByVal Data As String)

    Public Sub Connect(ByVal IP As String, ByVal Port As Integer)
        Try
            Client = New TcpClient
            Client.NoDelay = True
            ' The new TcpClient is the async state, so ConnectCallback completes the attempt it
            ' belongs to even if Connect runs again.
            Client.BeginConnect(IP, Port, New AsyncCallback(AddressOf ConnectCallback), Client)
        Catch ex As Exception
            Failed(ex.Message)
        End Try
    End Sub

    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        Dim tcpClient As TcpClient = CType(ar.AsyncState, TcpClient)
        Try
            tcpClient.EndConnect(ar)
            ClientStream = tcpClient.GetStream()
            IsConnected = True
            Dim ep As IPEndPoint = CType(tcpClient.Client.RemoteEndPoint, IPEndPoint)
            ' Raised on the socket thread before the first read starts; an exception from a
            ' handler reaches the Catch and ends the link through Failed.
            RaiseEvent Connected(ep.Address.ToString, ep.Port)
            ClientStream.BeginRead(byteResponse, 0, byteResponse.Length, AddressOf DataReceived, ClientStream)
        Catch ex As Exception
            Failed(ex.Message)
        End Try
    End Sub

    Private Sub DataReceived(ByVal ar As IAsyncResult)
        Try
            Dim stream As NetworkStream = CType(ar.AsyncState, NetworkStream)
            Dim bytesRead As Integer = stream.EndRead(ar)
            If bytesRead = 0 Then
                ' Zero bytes means the peer closed the connection.
                Failed("0 bytes received")
                Return
            End If
            Try
                ' Handler exceptions are swallowed here so they cannot stop the read chain.
                RaiseEvent ReceivedData(System.Text.Encoding.Default.GetString(byteResponse, 0, bytesRead))
            Catch
            End Try
            stream.BeginRead(byteResponse, 0, byteResponse.Length, AddressOf DataReceived, stream)
        Catch ex As Exception
            Failed(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes the link and reports it; the timers reconnect while IsConnected is False.
    ''' </summary>
    Private Sub Failed(ByVal Why As String)
        IsConnected = False
        ' Both flags are reset before Disconnected is raised, so its handlers already see the link
        ' as down.
        WebSocketStarted = False
        Try
            If Client IsNot Nothing Then Client.Close()
        Catch
        End Try
        Try
            RaiseEvent Disconnected(Why)
        Catch
        End Try
    End Sub

    Public Sub SendData(ByVal sData As String)
        SendDataByte(System.Text.Encoding.Default.GetBytes(sData))
    End Sub

    Public Sub SendDataByte(ByVal bData As Byte())
        Try
            SyncLock SendLock
                ' Before a connection is made ClientStream is Nothing, so sending then throws and
                ' goes through Failed, which raises Disconnected.
                ClientStream.Write(bData, 0, bData.Length)
            End SyncLock
        Catch ex As Exception
            Failed(ex.Message)
        End Try
    End Sub

End Class
