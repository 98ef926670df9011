Imports System.Net
Imports EVA_Server
Imports EVAServer.Tests.ClientServerTests

''' <summary>
''' Web access to the incidents over the HTTP and the TLS server.
''' </summary>
Public Class WebServerTests

    ''' <summary>Status code and body of a request, with Basic credentials when User is set.</summary>
    Private Shared Function Fetch(ByVal Url As String, Optional ByVal User As String = "", Optional ByVal PostBody As String = Nothing) As Tuple(Of Integer, String)
        ' Without a proxy the request goes straight to the local port, whatever proxy the machine
        ' is set up with.
        Dim Req As HttpWebRequest = CType(WebRequest.Create(Url), HttpWebRequest)
        Req.Proxy = Nothing
        ' User is given as name:pw and sent Base64-encoded as UTF-8 Basic credentials.
        If User <> "" Then Req.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(User))
        If PostBody IsNot Nothing Then
            Req.Method = "POST"
            Req.ContentType = "application/json; charset=UTF-8"
            Dim b() As Byte = Text.Encoding.UTF8.GetBytes(PostBody)
            ' The body must be written before GetResponse, which sends the request.
            Req.GetRequestStream.Write(b, 0, b.Length)
        End If
        Dim Resp As HttpWebResponse
        Try
            Resp = CType(Req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            ' An error status such as 401, 403 or 404 throws a WebException that carries the
            ' response; taking it from there keeps the code for the asserts, while failures
            ' without a response still throw.
            Resp = CType(ex.Response, HttpWebResponse)
        End Try
        Using r As New StreamReader(Resp.GetResponseStream, Text.Encoding.UTF8)
            Return Tuple.Create(CInt(Resp.StatusCode), r.ReadToEnd)
        End Using
    End Function

    Private Shared Sub ServesIncidents(ByVal Tls As Boolean)
        Dim Port As Integer = ChildProcess.FreePort(), WebPort As Integer = ChildProcess.FreePort()
        Dim Web As String = If(Tls, "SSLSERVERPORT=" & WebPort & vbLf & "SSLSERVERCERTFILE=" & TetraControlTests.Pfx & vbLf & "SSLSERVERCERTPW=test", "HTTPSERVERPORT=" & WebPort)
        ' Two web users with keys key1 and key2 and the tags FW1 and FW2; the test expects web to
        ' see anna's incident and web2 not to.
        Using srv As New ServerProcess(Config(Port) & "USER=web|pw|4|key1|FW1" & vbLf & "USER=web2|pw|4|key2|FW2" & vbLf & Web & vbLf)
            srv.Start(Port)
            Dim Url As String = If(Tls, "https://localhost:", "http://127.0.0.1:") & WebPort & "/"
            ' Today's date and time plus W1 give an incident ID that differs between runs.
            Dim EID As String = Now.ToString("yyyyMMddHHmmss") & "W1"
            Using anna = Login(Port, "anna")
                anna.Expect("GRUPPEN|")
                anna.Send(Line(EID, "CL-anna", "16", Now.ToString("dd.MM.yy HH:mm:ss")))
                anna.Send(Line(EID, "CL-anna", "15", "B3 Scheune"))
                anna.Send(Line(EID, "CL-anna", "51", "M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Wasser marsch"))
                ' Waiting for anna's own message confirms that the incident exists on the server
                ' before any web request is made.
                anna.Expect("Wasser marsch")

                Dim Refused = Fetch(Url & "einsaetze.json")
                Assert.Equal(401, Refused.Item1)
                Assert.Contains(EID, Fetch(Url & "einsaetze.json", "web:pw").Item2)
                Assert.DoesNotContain(EID, Fetch(Url & "einsaetze.json", "web2:pw").Item2)
                ' Asking for a single incident that web2 is not allowed to see gives 403, not an
                ' empty body.
                Assert.Equal(403, Fetch(Url & "einsatz.json?eid=" & EID, "web2:pw").Item1)
                ' The key key1 in the query string is enough without Basic credentials, as are
                ' user and pw in the next request.
                Assert.Contains("B3 Scheune", Fetch(Url & "einsatz.json?eid=" & EID & "&UserKey=key1").Item2)
                Assert.Contains("Wasser marsch", Fetch(Url & "meldungen.json?eid=" & EID & "&user=web&pw=pw").Item2)
                Assert.Equal(404, Fetch(Url & "fehlt.html", "web:pw").Item1)

                ' Posting JSON creates an incident; the test expects its title and address to
                ' reach the logged-in client as lines for fields 15 and 12 with "+".
                Dim Posted = Fetch(Url & "einsatz.json", "web:pw", "{""id"":4711,""title"":""TH Ölspur"",""address"":""Ringstraße 3, Musterdorf"",""ts_create"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds & "}")
                Assert.Equal(200, Posted.Item1)
                anna.Expect("|15|+|TH Ölspur")
                anna.Expect("|12|+|Ringstraße")
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub HttpServerServesIncidentsToWebUsers()
        ServesIncidents(False)
    End Sub

    <Fact>
    Public Sub TlsServerServesIncidentsToWebUsers()
        ServesIncidents(True)
    End Sub

    <Fact>
    Public Sub HTTPFileNameKeepsRequestsInsideTheWebFolder()
        Assert.Equal("index.html", ModHTTP.HTTPFileName("/"))
        ' ".." removes the segment before it, and the query and the fragment are cut off:
        ' /a/../b?x=1#y gives a/b.
        Assert.Equal("a/b", ModHTTP.HTTPFileName("/a/../b?x=1#y"))
        ' Backslashes count as separators, and ".." at the top cannot climb above the web folder,
        ' so only etc/passwd remains.
        Assert.Equal("etc/passwd", ModHTTP.HTTPFileName("/..\..\etc/passwd"))
        Assert.Equal("x/y", ModHTTP.HTTPFileName("C:\x\y"))
        ' A path that ends in "/" gets index.html appended, as "/" alone does.
        Assert.Equal("docs/index.html", ModHTTP.HTTPFileName("/docs/"))
    End Sub

    <Fact>
    Public Sub ProcHeadersReadsTargetHeadersAndBody()
        Dim Headers As New Dictionary(Of String, String)
        Dim Body As String = ""
        ' The header value "  x " is stored trimmed as x, and everything after the blank line
        ' becomes the body.
        Dim Target As String = ModHTTP.ProcHeaders(Headers, Body, "POST /einsatz.json?eid=1 HTTP/1.1" & vbCrLf & "Host:  x " & vbCrLf & "Cookie: UserKey=k" & vbCrLf & vbCrLf & "{""a"":1}")
        Assert.Equal("/einsatz.json?eid=1", Target)
        Assert.Equal("x", Headers("Host"))
        Assert.Equal("UserKey=k", Headers("Cookie"))
        Assert.Equal("{""a"":1}", Body)
        ' For a PUT the returned target is empty.
        Assert.Equal("", ModHTTP.ProcHeaders(Headers, Body, "PUT /x HTTP/1.1" & vbCrLf & vbCrLf))
    End Sub

End Class
