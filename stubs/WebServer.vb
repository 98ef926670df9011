Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Stand-in for the web services the EVA server polls or calls (Divera, FeuerSoftware,
''' eMonitor, Telegram, NBX and action URLs). An HTTP proxy and server: the program reaches it
''' through http_proxy=http://127.0.0.1:PORT, or directly by a URL that names it. A CONNECT is
''' answered with TLS (the PFX, whose names cover those hosts) and the request inside is read.
''' Each request is answered with the file DATADIR/host/path (404 if none; hosts without a
''' folder are refused) and logged with its body to DATADIR/requests.log.
''' </summary>
Module WebServer

    Private DataDir As String
    Private Cert As X509Certificate2
    Private ReadOnly LogLock As New Object

    Sub Run(ByVal Port As Integer, ByVal Rest() As String)
        DataDir = Rest(0)
        If Rest.Length > 1 Then Cert = New X509Certificate2(Rest(1), If(Rest.Length > 2, Rest(2), ""))
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("listening " & Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(Client)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient)
        Try
            Using Client
                Dim Stream As Stream = Client.GetStream()
                Dim Head As List(Of String) = ReadHead(Stream)
                Dim Parts() As String = Head(0).Split(" "c)
                Dim Host As String = HeaderValue(Head, "Host")
                If Parts(0) = "CONNECT" Then
                    Host = Parts(1).Split(":"c)(0)
                    If Cert Is Nothing OrElse Not Directory.Exists(Path.Combine(DataDir, Host)) Then
                        Reply(Stream, "502 Bad Gateway", New Byte() {})
                        Return
                    End If
                    Reply(Stream, "200 Connection established", Nothing)
                    Dim Ssl As New SslStream(Stream)
                    Ssl.AuthenticateAsServer(Cert)
                    Stream = Ssl
                    Head = ReadHead(Stream)
                    Parts = Head(0).Split(" "c)
                End If
                Dim Target As String = Parts(1)
                ' Through the proxy the target is an absolute URL.
                If Target.StartsWith("http://") Then
                    Dim u As New Uri(Target)
                    Host = u.Host
                    Target = u.PathAndQuery
                End If
                Host = Host.Split(":"c)(0)
                Dim Length As Integer = CInt(Val(HeaderValue(Head, "Content-Length")))
                Dim Body As String = Encoding.UTF8.GetString(ReadBytes(Stream, Length))
                SyncLock LogLock
                    File.AppendAllText(Path.Combine(DataDir, "requests.log"), Parts(0) & " " & Host & Target & " " & Body & vbLf)
                End SyncLock
                Console.WriteLine(Parts(0) & " " & Host & Target)
                Dim FileName As String = Path.Combine(DataDir, Host, Target.Split("?"c)(0).TrimStart("/"c))
                If File.Exists(FileName) Then
                    Reply(Stream, "200 OK", File.ReadAllBytes(FileName))
                Else
                    Reply(Stream, "404 Not Found", New Byte() {})
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine("error " & ex.Message)
        End Try
    End Sub

    Private Function HeaderValue(ByVal Head As List(Of String), ByVal Name As String) As String
        Dim l As String = Head.FirstOrDefault(Function(h) h.StartsWith(Name & ":", StringComparison.OrdinalIgnoreCase))
        Return If(l Is Nothing, "", l.Substring(Name.Length + 1).Trim)
    End Function

    ''' <summary>A status line and, unless Content is Nothing, the body with its length.</summary>
    Private Sub Reply(ByVal Stream As Stream, ByVal Status As String, ByVal Content() As Byte)
        Dim Head As String = "HTTP/1.1 " & Status & vbCrLf
        If Content IsNot Nothing Then Head &= "Content-Type: application/json; charset=utf-8" & vbCrLf & "Content-Length: " & Content.Length & vbCrLf & "Connection: close" & vbCrLf
        Dim b() As Byte = Encoding.ASCII.GetBytes(Head & vbCrLf)
        Stream.Write(b, 0, b.Length)
        If Content IsNot Nothing Then Stream.Write(Content, 0, Content.Length)
        Stream.Flush()
    End Sub

End Module
