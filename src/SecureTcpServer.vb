' Accepts TLS connections on one port through separate IPv4 and IPv6 listeners and wraps each
' accepted socket in a per-connection client object. Control runs from StartListening to the
' accept callback, which builds the client and starts the asynchronous server handshake. The
' handshake callback adds the client to ClientList, raises ClientConnected and starts the client's
' read loop. Each completed read appends text to the client's Data and raises DataArrived, which
' the server forwards as ClientDataReceivedCl; a zero-byte read or a failure raises Disconnected,
' which removes the client from the list. Outgoing text is cut into chunks and drained through a
' per-client queue by a single synchronous write chain.
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

Imports System.Collections.Generic
Imports System.Linq
Imports System.Collections.Concurrent

''' <summary>
''' Dispose and Finalize only stop the two listeners; connected clients stay open until
''' DisconnectAllClients, CheckAllClients or their own read failure closes them.
''' </summary>
Public Class SecureTcpServer
    Implements IDisposable

    ''' <summary>
    ''' One TLS connection: it owns the TcpClient, its SslStream, the receive buffer, the parsed
    ''' request state (headers, cookies, parameters) and the outgoing queue. The constructor wires
    ''' Disconnected to the server's ClientDisconnect, while DataArrived is wired only after the
    ''' handshake succeeds.
    ''' </summary>
    Public Class ClientClass

        Public Event Disconnected(Instance As ClientClass)

        Public Event DataArrived(ByRef Instance As ClientClass, Data As String)


        Public Client As TcpClient
        Public ClientStream As NetworkStream
        Public sslStream As SslStream = Nothing

        ''' <summary>
        ''' 32768-byte buffer (indices 0 to 32767) reused by every BeginRead; DataReceived decodes
        ''' only the count EndRead returns, so one event carries at most 32768 bytes.
        ''' </summary>
        Private byteResponse(32767) As Byte

        Private cUsername As String = ""
        Private cHostname As String = ""
        Private cIDIPPort As String = ""

        Public IsAuthorized As Boolean = False
        Public AccessLevel As Integer = 0
        Public GrpPRI As String = ""
        Public GrpRW As String = ""
        Public GrpALL As String = ""
        Public EID As String = ""
        Public EDUser As EDokuUserClass
        Public UserKey As String = ""

        ''' <summary>
        ''' Once True, set by a caller or by DataReceived spotting a UTF-8 charset, every later
        ''' chunk is decoded as UTF-8; nothing in this class sets it back to False.
        ''' </summary>
        Public EncodingUTF8 As Boolean = False ' temporär

        ''' <summary>
        ''' Both timestamps use local time; CheckAllClients compares them with Now in minutes to
        ''' drop idle connections.
        ''' </summary>
        Public TimeStampConnect As Date = Now
        Public TimeStampLastData As Date = Now
        Public IsWSS As Boolean = False
        Public IsSSL As Boolean = False

        Public Header As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) ' Case-insensitive dictionary keys
        Public Cookies As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) ' Case-insensitive dictionary keys
        Public Parameter As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) ' Case-insensitive dictionary keys

        Public RequestMethod As String = ""
        Public RequestFile As String = ""
        Public URL As String = ""
        ''' <summary>
        ''' Every received chunk is appended here after decoding; nothing in this class clears it.
        ''' </summary>
        Public Data As String = ""

        ''' <summary>
        ''' Buffers waiting to be written, in order; the queue object also serves as the lock
        ''' guarding sendingData.
        ''' </summary>
        Public writePendingData As New ConcurrentQueue(Of Byte())
        ''' <summary>
        ''' True while a Write chain is draining the queue, so only one chain writes to the stream
        ''' at a time.
        ''' </summary>
        Public sendingData As Boolean = False

        ''' <summary>
        ''' Rebuilds Cookies from a Cookie header value after clearing it. Example: "a=1; b = 2; c=;
        ''' =x" gives a→"1" and b→"2"; "c=" is skipped because "=" is its last character and "=x"
        ''' because "=" is its first. A later duplicate name overwrites the earlier value.
        ''' </summary>
        Public WriteOnly Property SetCookies As String
            Set(value As String)
                Cookies.Clear()
                value = value & ";"
                Dim Cookielist() As String = Split(value, ";")
                For i As Integer = LBound(Cookielist) To UBound(Cookielist)
                    Cookielist(i) = Cookielist(i).Trim
                    If Cookielist(i) <> "" Then
                        ' InStr is 1-based, so pos > 1 rules out an empty name and pos < Length an
                        ' empty value. For "b = 2" pos is 3: Substring(0, 2) gives "b " and
                        ' Substring(3) gives " 2", both trimmed.
                        Dim pos As Integer = InStr(Cookielist(i), "=")
                        If pos > 1 And pos < Cookielist(i).Length Then
                            Dim tKey As String = Cookielist(i).Substring(0, pos - 1).Trim
                            Dim tVal As String = Cookielist(i).Substring(pos).Trim
                            If Cookies.ContainsKey(tKey) Then
                                Cookies(tKey) = tVal
                            Else
                                Cookies.Add(tKey, tVal)
                            End If
                        End If
                    End If
                Next
            End Set
        End Property

        ''' <summary>
        ''' Accepts two formats. Text wrapped in braces is read as a JSON object and, if non-empty,
        ''' replaces Parameter wholesale. Anything else is read as "k=v&amp;k2=v2" and merged into
        ''' the existing Parameter, with both name and value decoded by URL2Text.
        ''' </summary>
        Public WriteOnly Property SetParameter As String
            Set(value As String)
                If value.StartsWith("{") And value.EndsWith("}") Then
                    Try
                        Dim serialize As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim newParameter As Dictionary(Of String, String) = serialize.Deserialize(Of Dictionary(Of String, String))(value)
                        If newParameter.Count > 0 Then
                            Parameter = newParameter
                        End If
                    Catch ex As Exception

                    End Try
                Else
                    value = value & "&"
                    ' The split happens before decoding, so an encoded "%26" inside a value
                    ' becomes "&" without starting a new pair.
                    Dim list() As String = Split(value, "&")
                    For i As Integer = LBound(list) To UBound(list)
                        If list(i).Trim <> "" Then
                            Dim pos As Integer = InStr(list(i), "=")
                            ' Same bounds as the cookie parser. Example "name=J%C3%BCrgen+X": the
                            ' name is trimmed and decoded to "name", and the untrimmed value
                            ' decodes to "Jürgen X".
                            If pos > 1 And pos < list(i).Length Then
                                Dim tKey As String = URL2Text(list(i).Substring(0, pos - 1).Trim)
                                Dim tVal As String = list(i).Substring(pos)

                                If Parameter.ContainsKey(tKey) Then
                                    Parameter(tKey) = URL2Text(tVal)
                                Else
                                    Parameter.Add(tKey, URL2Text(tVal))
                                End If
                            End If
                        End If
                    Next
                End If
            End Set
        End Property

        Public Property Username As String
            Get
                Username = cUsername
            End Get
            Set(value As String)
                cUsername = value
            End Set
        End Property

        Public Property IPAddress As String
            Get
                Try
                    IPAddress = CType(Client.Client.RemoteEndPoint, IPEndPoint).Address.ToString
                Catch SocketEx As SocketException
                    RaiseEvent Disconnected(Me)
                    Finalize()
                    GoTo oErr
                Catch ex As System.Exception
                    RaiseEvent Disconnected(Me)
                    Finalize()
                    GoTo oErr
                End Try
                Exit Property
oErr:
                IPAddress = "0.0.0.0"
            End Get
            Set(value As String)
            End Set
        End Property

        ''' <summary>
        ''' Same pattern as IPAddress: on failure it raises Disconnected, closes the connection and
        ''' returns 0, which CheckAllClients treats as a reason to drop the client.
        ''' </summary>
        Public Property Port As Integer
            Get
                Try
                    Port = CType(Client.Client.RemoteEndPoint, IPEndPoint).Port
                Catch SocketEx As SocketException
                    RaiseEvent Disconnected(Me)
                    Finalize()
                    GoTo oErr
                Catch ex As System.Exception
                    RaiseEvent Disconnected(Me)
                    Finalize()
                    GoTo oErr
                End Try
                Exit Property
oErr:
                Port = 0
            End Get
            Set(value As Integer)
            End Set
        End Property

        Public ReadOnly Property IDIPPort As String
            Get
                IDIPPort = cIDIPPort
            End Get
        End Property


        ''' <summary>
        ''' With leaveInnerStreamOpen False, closing sslStream also closes the network stream.
        ''' </summary>
        Public Sub New(theClient As TcpClient, ByRef certValidationCallback As RemoteCertificateValidationCallback, ByRef xParent As SecureTcpServer)
            Me.Client = theClient
            ' Socket send buffer of 1000 bytes, smaller than the 1360-character chunks SendData
            ' queues.
            Me.Client.SendBufferSize = 1000
            Dim leaveInnerStreamOpen As Boolean = False
            ' With a callback, the client certificate is judged by the callback the server was
            ' constructed with; without one, SslStream applies its default validation.
            If certValidationCallback IsNot Nothing Then
                Me.sslStream = New SslStream(Me.Client.GetStream, leaveInnerStreamOpen, certValidationCallback)
            Else
                Me.sslStream = New SslStream(Me.Client.GetStream, leaveInnerStreamOpen)
            End If
            cIDIPPort = IPAddress & ":" & Port
            ' A fresh header table, case-insensitive like the one of the field initializer.
            Header = New System.Collections.Generic.Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            TimeStampConnect = Now
            ' ClientDisconnect unsubscribes itself, so only the first Disconnected raised by this
            ' instance reaches the server.
            AddHandler Disconnected, AddressOf xParent.ClientDisconnect
        End Sub

        ''' <summary>
        ''' Closes the TLS stream, the raw stream if one was assigned, and the socket, then raises
        ''' Disconnected so the server drops the client from its list. Every exception is swallowed.
        ''' </summary>
        Public Sub Disconnect()
            Try
                If Not IsNothing(sslStream) Then
                    sslStream.Close()
                    sslStream.Dispose()
                End If
                If Not IsNothing(ClientStream) Then
                    ClientStream.Close()
                    ClientStream.Dispose()
                End If
                Client.Close()
                Try
                    RaiseEvent Disconnected(Me)
                Catch ex As Exception
                End Try
                ' Finalize closes and nulls sslStream and Client after they were already closed
                ' above; each field is checked for Nothing first.
                Finalize()
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Waits, pumping DoEvents, while another chain is sending, then queues the buffer. Under
        ''' the lock it claims sendingData and starts Write. If another caller claimed it first,
        ''' this call returns and leaves its buffer for that chain's next dequeue. A Nothing buffer
        ''' is ignored, and the sslStream parameter hides the field of the same name.
        ''' </summary>
        Private Sub EnqueueDataForWrite(ByVal sslStream As SslStream, ByVal buffer As Byte())
            Try
                If buffer Is Nothing Then
                    Exit Sub
                End If
                Dim writeInProgress As Boolean = False
                Do
                    If sendingData Then
                        My.Application.DoEvents()
                    Else
                        writeInProgress = True
                        writePendingData.Enqueue(buffer)
                    End If
                Loop Until writeInProgress

                SyncLock writePendingData
                    If sendingData Then
                        Return
                    End If
                    sendingData = True
                End SyncLock
                Write(sslStream)
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Sends one queued buffer per call and calls itself again, so the chain runs until the
        ''' queue is empty and then clears sendingData. The write is synchronous: under Mono a
        ''' BeginWrite waits for the pending BeginRead, and a Disconnect right after sending would
        ''' cut the answer short.
        ''' </summary>
        Private Sub Write(ByVal sslStream As SslStream)
            Dim writeItem As Byte() = Nothing
            Try

                ' Count > 0 is a cheap pre-check; TryDequeue still decides, since another thread
                ' may empty the queue in between. If the stream cannot write, the chain stops and
                ' any remaining buffers stay queued.
                If writePendingData.Count > 0 AndAlso writePendingData.TryDequeue(writeItem) Then
                    If sslStream.CanWrite Then
                        sslStream.Write(writeItem, 0, writeItem.Length)
                        ' Recursion depth grows with the queue length: one level per buffer
                        ' written in this chain.
                        Write(sslStream)
                    Else
                        SyncLock writePendingData
                            sendingData = False
                        End SyncLock
                    End If
                Else
                    SyncLock writePendingData
                        sendingData = False
                    End SyncLock
                End If

            Catch ex As Exception
                ' A failed write ends the chain and closes the connection.
                If DebugMode Then
                    If Not ex.InnerException Is Nothing Then
                        ErrLogWrite("Errbeginwr:" & ex.Message & "/" & ex.InnerException.Message)
                    Else
                        ErrLogWrite("Errbeginwr:" & ex.Message)
                    End If
                End If
                SyncLock writePendingData
                    sendingData = False
                End SyncLock
                ' Only the socket is closed and Disconnected is not raised here, so this alone
                ' does not remove the client from ClientList.
                Client.Close()
            End Try
        End Sub




        ''' <summary>
        ''' Cuts the string into pieces of at most 1360 characters, encodes each and queues it.
        ''' Example: 3000 characters become chunks of 1360, 1360 and 280. An empty string still
        ''' queues one zero-length buffer, because the loop tests its condition at the end.
        ''' </summary>
        Public Sub SendData(ByVal sData As String)
            Try
                Do
                    Dim chunkLength As Integer = sData.Length
                    If chunkLength > 1360 Then chunkLength = 1360 ' max data segment size
                    ' Encoding.Default is used whatever EncodingUTF8 says, so the send side and
                    ' the receive side of one client can use different encodings. The limit counts
                    ' characters, not bytes.
                    Dim byteSend() As Byte = Text.Encoding.Default.GetBytes(sData.Substring(0, chunkLength).ToCharArray)
                    EnqueueDataForWrite(sslStream, byteSend)
                    sData = sData.Substring(chunkLength)
                Loop While sData.Length > 0
            Catch ex As Exception
                If ex.InnerException IsNot Nothing Then
                    ErrLogWrite("ErrSendData:" & ex.Message & "/" & ex.InnerException.Message)
                Else
                    ErrLogWrite("ErrSendData:" & ex.Message)
                End If
            End Try
        End Sub

        ''' <summary>
        ''' The whole array is queued as one buffer, with no chunking.
        ''' </summary>
        Public Sub SendDataByte(ByVal bData() As Byte)
            EnqueueDataForWrite(sslStream, bData)
        End Sub

        ''' <summary>
        ''' Posts one asynchronous read into byteResponse. DataReceived posts the next one only
        ''' after handling a non-zero read, so at most one read is outstanding per client. The first
        ''' call comes from OnAuthenticateAsServerSub once the handshake has finished.
        ''' </summary>
        Public Sub ReadClientStream()
            Try
                If Not IsNothing(sslStream) Then
                    sslStream.BeginRead(byteResponse, 0, byteResponse.Length, AddressOf DataReceived, Nothing)
                End If
            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Completes the read. Zero bytes (peer closed), an unreadable stream or a missing stream
        ''' all close the connection and raise Disconnected. Otherwise the bytes are decoded,
        ''' appended to Data and passed on in DataArrived, and only then is the next read posted, so
        ''' a slow handler delays further reads for this client.
        ''' </summary>
        Private Sub DataReceived(ar As IAsyncResult)
            Try
                If Not IsNothing(ar) And Not IsNothing(sslStream) Then

                    Dim receivedBytesCount As Integer
                    If sslStream.CanRead Then
                        receivedBytesCount = sslStream.EndRead(ar)
                    Else
                        receivedBytesCount = 0
                    End If

                    If receivedBytesCount = 0 Then
                        If Not IsNothing(sslStream) Then sslStream.Close()
                        sslStream = Nothing
                        Client.Close()
                        RaiseEvent Disconnected(Me)
                    Else
                        Me.TimeStampLastData = Now
                        Dim Received As String = Encoding.Default.GetString(byteResponse, 0, receivedBytesCount)
                        ' The search leaves out the leading "c", so both "charset" and "Charset"
                        ' match; other casings such as "CHARSET=UTF-8" do not. A match switches
                        ' this and all later chunks to UTF-8.
                        If Me.EncodingUTF8 Or Received.Contains("harset=UTF-8") Or Received.Contains("harset=utf-8") Then
                            Received = System.Text.Encoding.UTF8.GetString(byteResponse, 0, receivedBytesCount)
                            Me.EncodingUTF8 = True
                        End If
                        Data &= Received
                        RaiseEvent DataArrived(Me, Received)
                        ReadClientStream()
                    End If

                Else
                    If Not IsNothing(sslStream) Then sslStream.Close()
                    sslStream = Nothing
                    Client.Close()
                    RaiseEvent Disconnected(Me)
                End If

            Catch ex As Exception
                ' If any step above throws, the same teardown runs. If the teardown throws too,
                ' Disconnected is still raised; repeated raises are harmless because the server's
                ' handler has already removed itself.
                Try
                    If Not IsNothing(sslStream) Then sslStream.Close()
                    sslStream = Nothing
                    Client.Close()
                    RaiseEvent Disconnected(Me)

                Catch exx As Exception
                    RaiseEvent Disconnected(Me)
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Closes and nulls the stream and the socket. Disconnect and the endpoint properties call
        ''' it directly, and it is safe to call again because each field is checked for Nothing.
        ''' </summary>
        Protected Overrides Sub Finalize()
            Try
                If sslStream IsNot Nothing Then
                    sslStream.Close()
                    sslStream = Nothing
                End If
                If Client IsNot Nothing Then
                    Client.Close()
                    Client = Nothing
                End If
            Catch ex As Exception

            End Try
        End Sub
    End Class

    ''' <summary>
    ''' Works from a copy because Disconnect ends up in ClientDisconnect, which removes the client
    ''' from ClientList. SyncLock is re-entrant on the same thread, so that nested lock does not
    ''' block, and Contains is already False there.
    ''' </summary>
    Public Sub DisconnectAllClients()
        SyncLock ClientList
            Try
                Dim TempList As New List(Of SecureTcpServer.ClientClass)
                For Each curClient As SecureTcpServer.ClientClass In ClientList
                    TempList.Add(curClient)
                Next
                For i As Integer = TempList.Count - 1 To 0 Step -1
                    Dim tClient As SecureTcpServer.ClientClass = TempList(i)
                    ClientList.Remove(tClient)
                    tClient.Disconnect()
                Next
            Catch exbusy As InvalidOperationException
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' A client connected for more than 15 minutes is dropped if it is not WSS, or if its Port
    ''' reads below 10, or if it sent no data for more than 11 minutes. Example: a WSS client
    ''' connected 20 minutes ago with data 5 minutes ago stays; with data 12 minutes ago it goes; a
    ''' non-WSS client at 16 minutes always goes.
    ''' </summary>
    Public Sub CheckAllClients()
        SyncLock ClientList
            Try
                Dim TempList As New List(Of SecureTcpServer.ClientClass)
                For Each curClient As SecureTcpServer.ClientClass In ClientList
                    If Now.Subtract(curClient.TimeStampConnect).TotalMinutes > 15 Then ' nach 15 Minuten
                        If Not curClient.IsWSS Or curClient.Port < 10 Or Now.Subtract(curClient.TimeStampLastData).TotalMinutes > 11 Then ' keine WSS Verbindung bzw. keine neuen Daten seit 11 Minuten ?
                            ' Each removal is logged to a per-day file named from the current
                            ' date.
                            TempList.Add(curClient) : If SettingLogHTTP > 0 Then LogWrite("Client wegen Inaktivität getrennt - " & curClient.IPAddress & "/" & curClient.Username, "Logs\HTTP_" & Now.ToString("yyyyMMdd") & ".log")
                        End If
                    End If
                Next
                ' Removal and Disconnect happen after the scan, so the list is not changed while
                ' it is being enumerated.
                For i As Integer = TempList.Count - 1 To 0 Step -1
                    Dim tClient As SecureTcpServer.ClientClass = TempList(i)
                    ClientList.Remove(tClient)
                    tClient.Disconnect()
                Next
            Catch exnull As NullReferenceException
            Catch exbusy As InvalidOperationException
            Catch ex As Exception
            End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' WSSonly limits delivery to IsWSS clients, and AuthorizedOnly (True by default) to
    ''' IsAuthorized ones. With the defaults, every authorized client gets the text, WSS or not.
    ''' Each client chunks the text separately through SendData.
    ''' </summary>
    Public Sub SendToAllClients(Data As String, Optional WSSonly As Boolean = False, Optional AuthorizedOnly As Boolean = True)
        Try
            For Each tClient As SecureTcpServer.ClientClass In ClientList
                If tClient.IsWSS Or Not WSSonly Then
                    If tClient.IsAuthorized Or Not AuthorizedOnly Then
                        tClient.SendData(Data)
                    End If
                End If
            Next
        Catch exbusy As InvalidOperationException
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same filters as the string overload; each selected client queues the same array as one
    ''' unchunked buffer.
    ''' </summary>
    Public Sub SendToAllClients(Data As Byte(), Optional WSSonly As Boolean = False, Optional AuthorizedOnly As Boolean = True)
        Try
            For Each tClient As SecureTcpServer.ClientClass In ClientList
                If tClient.IsWSS Or Not WSSonly Then
                    If tClient.IsAuthorized Or Not AuthorizedOnly Then
                        tClient.SendDataByte(Data)
                    End If
                End If
            Next
        Catch exbusy As InvalidOperationException
        Catch ex As Exception
        End Try
    End Sub

    Public Sub SendToClient(Client As SecureTcpServer.ClientClass, Data As String)
        If Client.IDIPPort.Length > 5 Then Client.SendData(Data)
    End Sub

    Public Sub SendToClient(Client As SecureTcpServer.ClientClass, Data As Byte())
        If Client.IDIPPort.Length > 5 Then Client.SendDataByte(Data)
    End Sub

    ''' <summary>
    ''' Accepts a certificate with no policy errors, or one whose only error is a missing remote
    ''' certificate while client certificates are optional. A combination such as
    ''' RemoteCertificateNotAvailable together with a chain error fails the equality test and is
    ''' rejected.
    ''' </summary>
    Public Function ValidateServerCert(sender As Object, certificate As X509Certificate, chain As X509Chain, sslPolicyErrors As SslPolicyErrors) As Boolean
        If sslPolicyErrors = SslPolicyErrors.None Then Return True
        Return sslPolicyErrors = SslPolicyErrors.RemoteCertificateNotAvailable AndAlso Not m_clientCertificateRequired
    End Function

    ''' <summary>
    ''' Builds the 12-byte input for the KeepAliveValues control code: an on/off flag, the idle time
    ''' and the probe interval, each a 4-byte unsigned integer in milliseconds. A zero time or
    ''' interval switches keepalive off. It returns False when IOControl throws; the callers ignore
    ''' the result.
    ''' </summary>
    Private Shared Function SetKeepAlive(ByRef tcpSocket As Socket, keepAliveTime As UInteger, keepAliveInterval As UInteger) As Boolean
        Dim inData(11) As [Byte]
        Dim inValue As UInteger = 1
        If keepAliveTime = 0 Or keepAliveInterval = 0 Then
            inValue = 0
        End If

        System.Array.Copy(BitConverter.GetBytes((inValue)), 0, inData, 0, 4)
        System.Array.Copy(BitConverter.GetBytes((keepAliveTime)), 0, inData, 4, 4)
        System.Array.Copy(BitConverter.GetBytes((keepAliveInterval)), 0, inData, 8, 4)

        Try
            ' Four-byte buffer for the control call's output, which is not read.
            Dim outData() As Byte = BitConverter.GetBytes((0UI))
            tcpSocket.IOControl(IOControlCode.KeepAliveValues, inData, outData)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private serverCert As X509Certificate
    Private certValidationCallback As RemoteCertificateValidationCallback
    Private onAcceptConnection As AsyncCallback
    ''' <summary>
    ''' Created in the full constructor and passed as the completion callback of every
    ''' BeginAuthenticateAsServer.
    ''' </summary>
    Public onAuthenticateAsServer As AsyncCallback
    ''' <summary>
    ''' Holds only clients whose handshake succeeded. Client objects exist earlier, from the accept
    ''' callback on, but are added in OnAuthenticateAsServerSub.
    ''' </summary>
    Public ClientList As New List(Of SecureTcpServer.ClientClass)
    ''' <summary>
    ''' Set True by a successful StartListening; StopListening leaves it unchanged.
    ''' </summary>
    Public Open As Boolean = False
    Private started As Boolean = False

    ''' <summary>
    ''' Decodes a fixed set of percent escapes one after another; any escape not listed stays as it
    ''' is. Order matters: "%C2%A7" must be replaced before "%A7", or it would become "%C2§". "+"
    ''' turns into a space before "%2B" turns into "+", so an encoded plus survives. "%25" comes
    ''' last, so "%2520" ends up as "%20" rather than a space.
    ''' </summary>
    Public Shared Function URL2Text(S As String) As String
        S = Replace(S, "%C2%A7", "§", 1, -1, CompareMethod.Text) ' § paragraph
        S = Replace(S, "%C3%9F", "ß", 1, -1, CompareMethod.Text) ' ß sz
        S = Replace(S, "%C3%A4", "ä", 1, -1, CompareMethod.Text) ' ä
        S = Replace(S, "%C3%B6", "ö", 1, -1, CompareMethod.Text) ' ö
        S = Replace(S, "%C3%BC", "ü", 1, -1, CompareMethod.Text) ' ü
        S = Replace(S, "%C3%84", "Ä", 1, -1, CompareMethod.Text)
        S = Replace(S, "%C3%96", "Ö", 1, -1, CompareMethod.Text)
        S = Replace(S, "%C3%9C", "Ü", 1, -1, CompareMethod.Text)
        S = Replace(S, "%A7", "§", 1, -1, CompareMethod.Text) ' § paragraph
        S = Replace(S, "%E4", "ä", 1, -1, CompareMethod.Text)
        S = Replace(S, "%F6", "ö", 1, -1, CompareMethod.Text)
        S = Replace(S, "%FC", "ü", 1, -1, CompareMethod.Text)
        S = Replace(S, "%DF", "ß", 1, -1, CompareMethod.Text)
        S = Replace(S, "%C4", "Ä", 1, -1, CompareMethod.Text)
        S = Replace(S, "%D6", "Ö", 1, -1, CompareMethod.Text)
        S = Replace(S, "%DC", "Ü", 1, -1, CompareMethod.Text)
        ' Binary comparisons match only the exact case written. "%3c" is left undecoded, while
        ' Text entries such as "%c3%bc" match either case.
        S = Replace(S, "%23", "#", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%20", " ", 1, -1, CompareMethod.Binary)
        S = Replace(S, "+", " ", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%2B", "+", 1, -1, CompareMethod.Text)
        S = Replace(S, "%2C", ",", 1, -1, CompareMethod.Text)
        S = Replace(S, "%2F", "/", 1, -1, CompareMethod.Text)
        S = Replace(S, "%3A", ":", 1, -1, CompareMethod.Text)
        S = Replace(S, "%3B", ";", 1, -1, CompareMethod.Text)
        S = Replace(S, "%26", "&", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%28", "(", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%29", ")", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%3C", "<", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%3D", "=", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%3E", ">", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%3F", "?", 1, -1, CompareMethod.Text)
        S = Replace(S, "%40", "@", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%5B", "[", 1, -1, CompareMethod.Text)
        S = Replace(S, "%5D", "]", 1, -1, CompareMethod.Text)
        S = Replace(S, "%7B", "{", 1, -1, CompareMethod.Text)
        S = Replace(S, "%7C", "|", 1, -1, CompareMethod.Text)
        S = Replace(S, "%7D", "}", 1, -1, CompareMethod.Text)
        S = Replace(S, "%7E", "~", 1, -1, CompareMethod.Text)
        S = Replace(S, "%1D", ChrW(29), 1, -1, CompareMethod.Text)
        S = Replace(S, "%1E", ChrW(30), 1, -1, CompareMethod.Text)
        S = Replace(S, "%1F", ChrW(31), 1, -1, CompareMethod.Text)
        S = Replace(S, "%24", "$", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%0D", ChrW(13), 1, -1, CompareMethod.Binary)     'Hex 13 CR
        S = Replace(S, "%0A", ChrW(10), 1, -1, CompareMethod.Binary)     'Hex 10 LF
        S = Replace(S, "%21", "!", 1, -1, CompareMethod.Text)
        S = Replace(S, "%22", """", 1, -1, CompareMethod.Binary)
        S = Replace(S, "%25", "%", 1, -1, CompareMethod.Binary)
        If IsNothing(S) Then S = ""
        URL2Text = S
    End Function

    Private listenPort As Integer
    Private listenerV4 As TcpListener
    Private listenerV6 As TcpListener
    ''' <summary>
    ''' Counter for Interlocked.Increment in Dispose, so the shutdown body runs only for the first
    ''' call.
    ''' </summary>
    Private disposed As Int32
    Private Thread As Thread

    Private m_clientCertificateRequired As Boolean
    Private m_checkCertifcateRevocation As Boolean
    ''' <summary>
    ''' Passed to BeginAuthenticateAsServer, where None lets the operating system choose the
    ''' protocol version.
    ''' </summary>
    Private m_sslProtocols As SslProtocols

    Public Property SslProtocols As SslProtocols
        Get
            SslProtocols = m_sslProtocols
        End Get
        Set(ByVal value As SslProtocols)
            m_sslProtocols = value
        End Set
    End Property

    Public Property CheckCertifcateRevocation As Boolean
        Get
            CheckCertifcateRevocation = m_checkCertifcateRevocation
        End Get
        Set(ByVal value As Boolean)
            m_checkCertifcateRevocation = value
        End Set
    End Property

    ''' <summary>
    ''' Also read by ValidateServerCert to decide whether a missing client certificate is
    ''' acceptable.
    ''' </summary>
    Public Property ClientCertificateRequired As Boolean
        Get
            ClientCertificateRequired = m_clientCertificateRequired
        End Get
        Set(ByVal value As Boolean)
            m_clientCertificateRequired = value
        End Set
    End Property

    ''' <summary>
    ''' Leaves every field at its default; the accept and handshake callbacks and the certificate
    ''' are only set by the other constructors.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(listenPort As Integer, serverCertificate As X509Certificate)
        Me.New(listenPort, serverCertificate, Nothing)
    End Sub

    ''' <summary>
    ''' An invalid port or a missing certificate is only logged; construction goes on with the given
    ''' values.
    ''' </summary>
    Public Sub New(listenPort As Integer, serverCertificate As X509Certificate, certValidationCallback As RemoteCertificateValidationCallback)
        If ((listenPort < 1) OrElse (listenPort > 65535)) Then
            ErrLogWrite("SSL-Server New: TCP Port ungültig")
        End If
        If (serverCertificate Is Nothing) Then
            ErrLogWrite("SSL-Server New: Zertifikat ungültig/fehlt")
        End If
        Me.onAcceptConnection = New AsyncCallback(AddressOf OnAcceptConnectionSub)
        Me.onAuthenticateAsServer = New AsyncCallback(AddressOf OnAuthenticateAsServerSub)
        Me.serverCert = serverCertificate
        Me.certValidationCallback = certValidationCallback
        Me.listenPort = listenPort
        Me.disposed = 0
        Me.m_checkCertifcateRevocation = False
        Me.m_clientCertificateRequired = False
        Me.m_sslProtocols = SslProtocols.None
        Me.CheckCertifcateRevocation = False
        Me.ClientCertificateRequired = False
        Me.SslProtocols = SslProtocols.None
    End Sub

    ''' <summary>
    ''' Removes both handlers first, so a later Disconnected from the same client does nothing here.
    ''' It then removes the client under the list lock and raises ClientDisconnected and
    ''' ClientListChange, swallowing handler exceptions. It runs on whichever thread raised
    ''' Disconnected, such as a read callback or a Disconnect caller.
    ''' </summary>
    Private Sub ClientDisconnect(Client As SecureTcpServer.ClientClass)
        Dim IDPort As String = Client.IDIPPort  ' IP/Port des Clients

        RemoveHandler Client.Disconnected, AddressOf ClientDisconnect
        RemoveHandler Client.DataArrived, AddressOf ClientDataArrived
        SyncLock ClientList
            If ClientList.Contains(Client) Then ' Wenn der Eintrag noch in der Liste vorhanden ist
                Try
                    ClientList.Remove(Client)
                Catch
                End Try
            End If
        End SyncLock

        Try
            RaiseEvent ClientDisconnected(Client)
        Catch ex As Exception
        End Try
        Try
            RaiseEvent ClientListChange()
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' A second call is only logged and does not stop; existing listeners are reused because each
    ''' is created only while its field is Nothing. Any exception is logged, and started stays
    ''' False.
    ''' </summary>
    Public Sub StartListening()
        If Me.started Then
            ErrLogWrite("SSL-Server läuft bereits")
        End If
        Try
            If Socket.OSSupportsIPv4 AndAlso ((Me.listenerV4 Is Nothing)) Then
                Dim localEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, listenPort)
                Me.listenerV4 = New TcpListener(localEndPoint)
                listenerV4.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                ' 109000 ms of idle time before the first probe, then a probe every 2000 ms.
                SetKeepAlive(listenerV4.Server, 109000, 2000)
            End If

            If Socket.OSSupportsIPv6 AndAlso ((Me.listenerV6 Is Nothing)) Then
                Dim localEndPoint2 As IPEndPoint = New IPEndPoint(IPAddress.IPv6Any, listenPort)
                Me.listenerV6 = New TcpListener(localEndPoint2)
                ' On Linux an IPv6 socket also takes the IPv4 port unless it is IPv6-only.
                listenerV6.Server.SetSocketOption(SocketOptionLevel.IPv6, SocketOptionName.IPv6Only, True)
                listenerV6.Server.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
                SetKeepAlive(listenerV6.Server, 109000, 2000)
            End If

            If Me.listenerV4 IsNot Nothing Then
                Me.listenerV4.Start()
                ' Each listener passes itself as the async state, so the accept callback re-arms
                ' the listener that fired.
                Me.listenerV4.BeginAcceptTcpClient(Me.onAcceptConnection, Me.listenerV4)
            End If
            If Me.listenerV6 IsNot Nothing Then
                Me.listenerV6.Start()
                Me.listenerV6.BeginAcceptTcpClient(Me.onAcceptConnection, Me.listenerV6)
            End If

            Me.started = True
            Open = True
        Catch ex As Exception
            ErrLogWrite("SSL-Server Start:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Stops accepting but leaves connected clients alone. The listener objects are kept, so a
    ''' later StartListening starts them again.
    ''' </summary>
    Public Sub StopListening()
        If Me.started Then
            Me.started = False
            If Me.listenerV4 IsNot Nothing Then
                Me.listenerV4.Stop()
            End If
            If Me.listenerV6 IsNot Nothing Then
                Me.listenerV6.Stop()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Posts the next accept before finishing this one, so new connections are taken while this
    ''' handshake runs. Once started is False, a completing accept is neither re-armed nor ended.
    ''' Any exception ends the handling of this connection only.
    ''' </summary>
    Private Sub OnAcceptConnectionSub(result As IAsyncResult)
        Dim Listener As TcpListener = TryCast(result.AsyncState, TcpListener)
        Dim Client As SecureTcpServer.ClientClass = Nothing
        Try
            If Me.started Then
                Listener.BeginAcceptTcpClient(Me.onAcceptConnection, Listener)
            Else
                Return
            End If

            Dim acceptedTcpClient As TcpClient = Listener.EndAcceptTcpClient(result)
            Client = New ClientClass(acceptedTcpClient, certValidationCallback, Me)

            ' The client object travels as the async state, and OnAuthenticateAsServerSub reads it
            ' back from there.
            Client.sslStream.BeginAuthenticateAsServer(Me.serverCert, Me.m_clientCertificateRequired, Me.m_sslProtocols, Me.m_checkCertifcateRevocation, Me.onAuthenticateAsServer, Client)

        Catch ex As Exception
            If Client IsNot Nothing Then Client = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Only an encrypted stream finishes the handshake. It then subscribes DataArrived, adds the
    ''' client to the list, raises ClientConnected with "address:port" and starts the read loop. If
    ''' EndAuthenticateAsServer throws, the catch disposes the TLS stream, and with it the network
    ''' stream.
    ''' </summary>
    Private Sub OnAuthenticateAsServerSub(result As IAsyncResult)
        Dim Client As SecureTcpServer.ClientClass = Nothing
        Try
            Client = TryCast(result.AsyncState, SecureTcpServer.ClientClass)
            If Not Client.sslStream Is Nothing Then
                If Client.sslStream.IsEncrypted Then
                    Client.sslStream.EndAuthenticateAsServer(result)
                    AddHandler Client.DataArrived, AddressOf ClientDataArrived
                    SyncLock ClientList
                        ClientList.Add(Client)
                    End SyncLock
                    Try
                        ' ClientConnected carries only a string; IPAddress and Port are read again
                        ' here, and a failure there raises Disconnected.
                        RaiseEvent ClientConnected(Client.IPAddress & ":" & Client.Port)
                    Catch
                    End Try
                    Client.ReadClientStream()
                End If
            End If

        Catch ex As Exception
            If Client.sslStream IsNot Nothing Then
                Client.sslStream.Dispose()
                Client.sslStream = Nothing
            End If

        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Increment returns 1 only for the first caller, even across threads, so listeners are
            ' stopped at most once.
            If Interlocked.Increment(Me.disposed) = 1 Then
                If Me.listenerV4 IsNot Nothing Then
                    Me.listenerV4.Stop()
                End If
                If Me.listenerV6 IsNot Nothing Then
                    Me.listenerV6.Stop()
                End If
                Me.listenerV4 = Nothing
                Me.listenerV6 = Nothing
                ' Dispose has already run, so the runtime's finalizer call, which would only call
                ' Dispose again, is suppressed.
                GC.SuppressFinalize(Me)
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overloads Overrides Sub Finalize()
        Me.Dispose()
    End Sub

    ''' <summary>
    ''' Forwards each client's data to the server-level event on the read-callback thread, before
    ''' that client's next read is posted.
    ''' </summary>
    Private Sub ClientDataArrived(ByRef Client As SecureTcpServer.ClientClass, Data As String)
        RaiseEvent ClientDataReceivedCl(Client, Data)
    End Sub

    Public Event ClientDataReceivedCl(ByRef Client As SecureTcpServer.ClientClass, Data As String)
    Public Event ClientConnected(mess As String)
    Public Event ClientDisconnected(Client As ClientClass)
    Public Event ClientListChange()
    Public Event Closed()


End Class
