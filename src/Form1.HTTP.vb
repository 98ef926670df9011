Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions

Partial Public Class Form1

#Region "HTTP-Server"
    ''' <summary>
    ''' Set up by StartHTTPServer. HTTPAccepted uses it to finish each accept and queue the next
    ''' one.
    ''' </summary>
    Private HTTPListener As TcpListener

    ''' <summary>
    ''' Plain HTTP server on HTTPSERVERPORT: each connection carries one request, answered by
    ''' HTTPAnswer and then closed.
    ''' </summary>
    Private Sub StartHTTPServer(ByVal Port As String)
        Try
            ' Val reads the leading number of Port, so "8080x" gives 8080, and a text with no
            ' leading digits gives 0.
            HTTPListener = New TcpListener(IPAddress.Any, CInt(Val(Port)))
            HTTPListener.Start()
            ' Only one accept is pending at a time. HTTPAccepted queues each following one.
            HTTPListener.BeginAcceptTcpClient(AddressOf HTTPAccepted, Nothing)
        Catch ex As Exception
            ErrLogWrite("HTTP-Server Start:" & ex.Message)
        End Try
    End Sub

    Private Sub HTTPAccepted(ByVal ar As IAsyncResult)
        Dim Tcp As TcpClient
        ' If EndAcceptTcpClient throws, the sub exits before queuing another accept, and no
        ' further connections are taken.
        Try
            Tcp = HTTPListener.EndAcceptTcpClient(ar)
            ' The next accept is queued before this request is read, so a slow client does not
            ' hold up other connections.
            HTTPListener.BeginAcceptTcpClient(AddressOf HTTPAccepted, Nothing)
        Catch ex As Exception
            Exit Sub
        End Try
        Try
            ' Each Read waits at most 10 seconds. A timeout throws, lands in the Catch, and the
            ' Finally closes the connection.
            Tcp.ReceiveTimeout = 10000
            Dim Stream As NetworkStream = Tcp.GetStream
            Dim Received As New List(Of Byte)
            Dim Buffer(8191) As Byte
            Dim Enc As Encoding = Encoding.Default
            Dim Request As String = ""
            Do
                Dim n As Integer = Stream.Read(Buffer, 0, Buffer.Length)
                ' A connection that closes before the request is complete gets no answer. The
                ' Finally still runs and closes it.
                If n <= 0 Then Exit Sub
                Received.AddRange(Buffer.Take(n))
                ' Decoded as the TLS server does: ANSI, or UTF-8 when the request declares it.
                Request = Encoding.Default.GetString(Received.ToArray)
                ' "harset=utf-8" matches "charset=utf-8" in any case. Once Enc is UTF-8 it stays
                ' so for later reads.
                If Request.ToLower.Contains("harset=utf-8") Then Enc = Encoding.UTF8
                Request = Enc.GetString(Received.ToArray)
            Loop Until HTTPRequestComplete(Request, Enc)
            ' Wraps the plain connection in a ClientClass holding the request text, so HTTPAnswer
            ' serves both servers the same way.
            Dim Client As New SecureTcpServer.ClientClass(Tcp, Nothing, New SecureTcpServer) With {.Data = Request}
            ' HTTPAnswer runs on the form's thread through Invoke. This worker thread waits for
            ' the answer bytes and writes them itself.
            Dim Answer() As Byte = CType(Me.Invoke(New Func(Of SecureTcpServer.ClientClass, Byte())(AddressOf HTTPAnswer), Client), Byte())
            Stream.Write(Answer, 0, Answer.Length)
        Catch ex As Exception
            ErrLogWrite("HTTP-Server:" & ex.Message)
        Finally
            Tcp.Close()
        End Try
    End Sub

    ''' <summary>
    ''' TLS server on SSLSERVERPORT with the certificate SSLSERVERCERTFILE.
    ''' </summary>
    Private Sub StartSSLServer()
        Try
            SSLs = New SecureTcpServer(SSLServerPort, New X509Certificate2(SSLServerCertFile, SSLServerCertPW))
            SSLs.StartListening()
        Catch ex As Exception
            ErrLogWrite("SSL-Server Start:" & ex.ToString)
        End Try
    End Sub

    Private Sub SSLsClientConnected(ByVal Mess As String) Handles SSLs.ClientConnected
        If SettingLogHTTP > 0 Then LogWrite("Verbunden - " & Mess, "Logs\HTTP_" & Now.ToString("yyyyMMdd") & ".log")
    End Sub

    ''' <summary>
    ''' Client.Data collects all that the connection received; once the request is complete it is
    ''' answered and the connection closed.
    ''' </summary>
    Private Sub SSLsClientDataReceived(ByRef Client As SecureTcpServer.ClientClass, ByVal xData As String) Handles SSLs.ClientDataReceivedCl
        If Me.InvokeRequired Then
            ' The event is re-raised on the form's thread, and skipped once the form is disposed.
            ' The completeness check uses Client.Data, all that was gathered so far, not just
            ' xData.
            If Not Me.IsDisposed Then Me.Invoke(New SSLClRecDelegate(AddressOf SSLsClientDataReceived), New Object() {Client, xData})
        ElseIf HTTPRequestComplete(Client.Data, If(Client.EncodingUTF8, Encoding.UTF8, Encoding.Default)) Then
            Client.SendDataByte(HTTPAnswer(Client))
            Client.Disconnect()
        End If
    End Sub

    ''' <summary>
    ''' True when the headers have ended and the body holds Content-Length bytes in Enc.
    ''' </summary>
    Private Function HTTPRequestComplete(ByVal Data As String, ByVal Enc As Encoding) As Boolean
        ' The headers end at the first empty line.
        Dim HeaderEnd As Integer = Data.IndexOf(vbCrLf & vbCrLf)
        If HeaderEnd < 0 Then Return False
        ' Only the header part is searched. Multiline lets ^ match at the start of each header
        ' line.
        Dim Len As Match = Regex.Match(Data.Substring(0, HeaderEnd), "^Content-Length:\s*(\d+)", RegexOptions.IgnoreCase Or RegexOptions.Multiline)
        ' Without a Content-Length header, the request counts as complete at the header end. With
        ' Content-Length: 5 and body "hello" it is complete; with body "he" it waits for more.
        Return Not Len.Success OrElse Enc.GetByteCount(Data.Substring(HeaderEnd + 4)) >= CInt(Len.Groups(1).Value)
    End Function

    ''' <summary>
    ''' Answers the request in Client.Data for a Typ 4 user, known by key (cookie or parameter
    ''' UserKey), by the parameters user and pw, or by Basic authentication.
    ''' </summary>
    Private Function HTTPAnswer(ByVal Client As SecureTcpServer.ClientClass) As Byte()
        Dim Body As String = ""
        ' ProcHeaders fills Client.Header and Body and returns the URL.
        Client.URL = ProcHeaders(Client.Header, Body, Client.Data)
        ' The method is the first word of the request line, for example "POST" from "POST
        ' /einsatz.json HTTP/1.1".
        Client.RequestMethod = Client.Data.Split(" "c)(0)
        Client.RequestFile = HTTPFileName(Client.URL)
        If Client.Header.ContainsKey("Cookie") Then Client.SetCookies = Client.Header("Cookie")
        If Client.URL.Contains("?") Then Client.SetParameter = Client.URL.Substring(Client.URL.IndexOf("?") + 1)

        Dim Key As String = ""
        ' A UserKey parameter takes precedence over a UserKey cookie.
        If Not Client.Parameter.TryGetValue("UserKey", Key) Then Client.Cookies.TryGetValue("UserKey", Key)
        If Key <> "" Then Client.EDUser = GetUserHTTPkey(Key)
        ' Users are looked up by key first, then by the user and pw parameters, then by Basic
        ' authentication. Each later source is tried only when no user was found yet.
        If Client.EDUser Is Nothing AndAlso Client.Parameter.ContainsKey("user") AndAlso Client.Parameter.ContainsKey("pw") Then
            Client.EDUser = GetUserHTTP(Client.Parameter("user"), Client.Parameter("pw"))
        End If
        Dim Auth As String = ""
        If Client.EDUser Is Nothing AndAlso Client.Header.TryGetValue("Authorization", Auth) AndAlso Auth.StartsWith("Basic ") Then
            ' Basic credentials are base64 of "user:pw". The split is at the first colon, so
            ' "u1:x:y" gives user "u1" and password "x:y".
            Dim UserPw As String = Encoding.UTF8.GetString(Convert.FromBase64String(Auth.Substring(6).Trim))
            If UserPw.Contains(":") Then Client.EDUser = GetUserHTTP(UserPw.Substring(0, UserPw.IndexOf(":")), UserPw.Substring(UserPw.IndexOf(":") + 1))
        End If
        Client.IsAuthorized = Client.EDUser IsNot Nothing
        If SettingLogHTTP > 0 Then LogWrite(Client.RequestMethod & " " & Client.URL & " - " & Client.IPAddress & "/" & If(Client.IsAuthorized, Client.EDUser.Username, "-"), "Logs\HTTP_" & Now.ToString("yyyyMMdd") & ".log")
        ' Unauthorized requests get HTTPUnAuthorized's text as ASCII bytes, without going through
        ' HTTPResponse.
        If Not Client.IsAuthorized Then Return Encoding.ASCII.GetBytes(HTTPUnAuthorized())

        Dim EID As String = ""
        Client.Parameter.TryGetValue("eid", EID)
        ' An incident is shown only to users who may read it, as for the clients.
        If EID <> "" AndAlso Client.EDUser(EinsatzGruppen(EID)) < 1 Then Return HTTPResponse("403 Forbidden", "text/plain", "Zugriff verweigert.")
        ' Known JSON names are answered from incident data. A name that needs eid but has none
        ' falls through to the file lookup below.
        Select Case Client.RequestFile.ToLower
            Case "einsaetze.json" : Return HTTPResponse("200 OK", "application/json", EListeToJSON(Client.EDUser))
            Case "neuester.json" : Return HTTPResponse("200 OK", "application/json", ToJSON(GetNewestEID(Client.EDUser)))
            Case "einsatz.json"
                If Client.RequestMethod = "POST" Then
                    ' A POST to einsatz.json passes the body and URL to ProcDiveraData and is
                    ' always answered with success.
                    ProcDiveraData(Body, Client.URL, Client.EDUser)
                    Return HTTPResponse("200 OK", "application/json", "{""success"":true}")
                End If
                If EID <> "" Then Return HTTPResponse("200 OK", "application/json", ToJSON(PaketToEinsatzWS(EID)))
            Case "meldungen.json" : If EID <> "" Then Return HTTPResponse("200 OK", "application/json", EinsatzMeldungenToJSON(EID))
            Case "personal.json" : If EID <> "" Then Return HTTPResponse("200 OK", "application/json", EinsatzPersonalToJSON(EID))
            Case "einheiten.json" : If EID <> "" Then Return HTTPResponse("200 OK", "application/json", EinsatzEinheitenToJSON(EID))
        End Select

        ' Any other name is served from the Web folder under the current directory.
        Dim FileName As String = Path.Combine(My.Computer.FileSystem.CurrentDirectory, "Web", Client.RequestFile)
        If Not File.Exists(FileName) Then Return HTTPResponse("404 Not Found", "text/plain", "Nicht gefunden.")
        Dim ContentType As String = "text/plain"
        ' Extensions not listed here are sent as text/plain.
        Select Case Path.GetExtension(FileName).ToLower
            Case ".html", ".htm" : ContentType = "text/html"
            Case ".js" : ContentType = "application/javascript"
            Case ".css" : ContentType = "text/css"
            Case ".json" : ContentType = "application/json"
        End Select
        Return HTTPResponse("200 OK", ContentType, ReadFile(FileName))
    End Function

    Private Function HTTPResponse(ByVal Status As String, ByVal ContentType As String, ByVal Content As String) As Byte()
        ' Content-Length counts UTF-8 bytes, not characters, so "ä" counts as 2. Connection: close
        ' matches the one request per connection handled above.
        Dim Bytes() As Byte = Encoding.UTF8.GetBytes(Content)
        Dim Head As String = "HTTP/1.1 " & Status & vbCrLf & "Content-Type: " & ContentType & "; charset=utf-8" & vbCrLf &
            "Content-Length: " & Bytes.Length.ToString & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
        Return Encoding.ASCII.GetBytes(Head).Concat(Bytes).ToArray
    End Function
#End Region

End Class
