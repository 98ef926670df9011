Imports EVAServer.Tests.ClientServerTests

''' <summary>
''' Divera: alarm polling and unit data through the web stand-in (as proxy), and the socket link
''' to the WebSocket stand-in on port 443.
''' </summary>
Public Class DiveraTests

    ''' <summary>
    ''' This is taken once per class, and it serves both as the alarm's creation time and as the
    ''' base of the token's expiry, so the alarm counts as current.
    ''' </summary>
    Private Shared ReadOnly Unix As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds

    ''' <summary>The web stand-in with the Divera replies and a token for the socket link.</summary>
    Public Shared Function WebStandIn(ByVal Port As Integer) As ChildProcess
        ' The web child process serves replies by host and path. Each WriteFile sets the body
        ' returned for one such address.
        Dim Web As New ChildProcess("web " & Port & " . " & TetraControlTests.Pfx & " test")
        ' The last-alarm reply has a text with an escaped newline, an address in the form "street
        ' number, town", and groups 11 and 12, whose names come from pull/all.
        Web.WriteFile("www.divera247.com/api/last-alarm", "{""success"":true,""data"":{""id"":555,""title"":""F2 Kaminbrand"",""text"":""Rauch\nFlammen sichtbar"",""address"":""Lindenweg 7, Musterhausen"",""ts_create"":" & Unix & ",""group"":[11,12]},""ucr"":1}")
        Web.WriteFile("www.divera247.com/api/v2/pull/all", "{""success"":true,""data"":{""cluster"":{""group"":{""11"":{""name"":""Zug 1""},""12"":{""name"":""Zug 2""}}}}}")
        ' This is the token's middle part: JSON with exp set 3 * 86400 = 259200 seconds ahead, in
        ' base64url form (no "=" padding, "+" becomes "-", "/" becomes "_"). Header and signature
        ' are just "h" and "s".
        Dim Payload As String = Convert.ToBase64String(Text.Encoding.UTF8.GetBytes("{""exp"":" & (Unix + 3 * 86400) & "}")).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        ' The server fetches the token from this address, because DiveraConfig sets it as
        ' SSLCLJWTURL.
        Web.WriteFile("127.0.0.1/jwt", "{""success"":true,""data"":{""jwt"":""h." & Payload & ".s""}}")
        ' The web process must be listening before the server starts, or the first poll would
        ' fail.
        Web.ExpectOutput("listening")
        Return Web
    End Function

    ''' <summary>
    ''' Adds to Config the status port and its key, the alarm key, both polls, FW1 in
    ''' EDOKUXMLFILEGRPRI, a 5-second interval, and the socket host and token address.
    ''' </summary>
    Public Shared Function DiveraConfig(ByVal Port As Integer, ByVal AAFPort As Integer, ByVal WebPort As Integer) As String
        Return Config(Port) & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPTSTATUS=aafkey" & vbLf & "DIVERAALARMKEY=abcdefghijklmnopqrstuvwxyz" & vbLf &
            "GETDIVERAALARM=1" & vbLf & "GETDIVERADATA=1" & vbLf & "EDOKUXMLFILEGRPRI=FW1" & vbLf & "XMLINTERVALL=5" & vbLf &
            "SSLCLURL=localhost" & vbLf & "SSLCLJWTURL=http://127.0.0.1:" & WebPort & "/jwt" & vbLf
    End Function

    <Fact>
    Public Sub PolledAlarmBecomesOneIncidentWithUnitNamesAndSocketSetsStatus()
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort(), WebPort As Integer = ChildProcess.FreePort()
        ' The ws child process listens on 443, the port the socket link connects to on the
        ' SSLCLURL host.
        Using web = WebStandIn(WebPort), socket As New ChildProcess("ws 443 " & TetraControlTests.Pfx & " test"),
              srv As New ServerProcess(DiveraConfig(Port, AAFPort, WebPort))
            ' FMS.csv ties unit ID 30 to code 61234567, so a status event for vehicle 30 leaves
            ' under that code.
            srv.WriteFile("FMS.csv", "61234567;30;Florian 1;Bem" & vbLf)
            ' The proxy sends the server's web requests to the web process, which answers by host
            ' and path.
            srv.Env("http_proxy") = "http://127.0.0.1:" & WebPort
            socket.ExpectOutput("listening")
            srv.Start(Port)
            Using anna = Login(Port, "anna"), aaf As New LineClient(AAFPort, "aafkey")
                anna.Expect("F2 Kaminbrand")
                ' The newline in the alarm text arrives as "/".
                anna.Expect("|14|+|Rauch/Flammen sichtbar")
                ' The socket link: upgrade, open packet, authentication with the token, an event.
                socket.ExpectOutput("GET /socket.io/?EIO=3&transport=websocket")
                socket.ExpectOutput("upgraded")
                ' Starts the handshake with an open packet ("0") carrying session and ping
                ' settings, followed by "40". The server must then send authenticate with the
                ' token fetched from /jwt.
                socket.Send("0{""sid"":""abc"",""upgrades"":[],""pingInterval"":5000,""pingTimeout"":60000}")
                socket.Send("40")
                socket.ExpectOutput("text 42[""authenticate"",{ ""jwt"": ""h.")
                ' This event sets vehicle 30 to FMS status 4.
                socket.Send("42[""cluster-vehicle"",{""vehicle"":{""id"":30,""fmsstatus_id"":4,""fmsstatus_ts"":" & Unix & "},""cluster"":1}]")
                ' The status link reports the change with the code from FMS.csv and status 4.
                aaf.Expect(":FZ:|61234567|4|")
                ' The groups show with their names once the unit data is in; the next poll finds
                ' the same alarm.
                anna.Expect("|27|+|Zug 1,Zug 2", 90)
                ' Counts the accesskey polls in the web process output. Two or more means at least
                ' one poll has come after the alarm was first taken.
                Assert.True(ChildProcess.WaitFor(Function() Text.RegularExpressions.Regex.Matches(web.Printed, "last-alarm\?accesskey=").Count >= 2, 90))
            End Using
            Using carl = Login(Port, "carl")
                carl.Expect("GRUPPEN|")
                Threading.Thread.Sleep(1000)
                ' Though the alarm was polled at least twice, carl sees one incident line with the
                ' title and one with the address split by RS into town, street and number.
                Assert.Single(carl.Lines.Where(Function(l) l.Contains("|03|") And l.Contains("F2 Kaminbrand")))
                Assert.Single(carl.Lines.Where(Function(l) l.Contains("|03|") And l.Contains(ChrW(30) & "Musterhausen" & ChrW(30) & "Lindenweg" & ChrW(30) & "7" & ChrW(30))))
            End Using
        End Using
    End Sub

End Class
