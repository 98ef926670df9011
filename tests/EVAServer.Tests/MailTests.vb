Imports EVAServer.Tests.ClientServerTests

''' <summary>
''' Mail of incident reports to the SMTP stand-in, the Telegram notice of a chat line and the
''' actions on a new incident, through the web stand-in.
''' </summary>
Public Class MailTests

    ''' <summary>
    ''' Polls the SMTP process's folder for up to 40 seconds for an .eml file whose first header
    ''' names the recipient, and fails the test if none appears.
    ''' </summary>
    Private Shared Function Mail(ByVal Smtp As ChildProcess, ByVal Recipient As String) As String
        Dim Found As String = Nothing
        ChildProcess.WaitFor(Function()
                                 Found = Directory.GetFiles(Smtp.Dir, "mail-*.eml").Select(Function(f) File.ReadAllText(f)).FirstOrDefault(Function(m) m.StartsWith("X-Recipients: " & Recipient))
                                 Return Found IsNot Nothing
                             End Function, 40)
        Assert.NotNull(Found)
        ' The body comes base64-encoded when it holds characters beyond ASCII.
        Dim HeadEnd As Integer = Found.IndexOf(vbCrLf & vbCrLf)
        If Found.Substring(0, HeadEnd).Contains("Content-Transfer-Encoding: base64") Then
            ' Line breaks inside the base64 are removed before decoding. Headers plus the decoded
            ' UTF-8 body are then returned, so callers search plain text.
            Return Found.Substring(0, HeadEnd) & vbCrLf & Text.Encoding.UTF8.GetString(Convert.FromBase64String(Found.Substring(HeadEnd).Replace(vbCrLf, "")))
        End If
        Return Found
    End Function

    <Fact>
    Public Sub ReportsMailTelegramAndActionsGoOut()
        Dim Port As Integer = ChildProcess.FreePort(), SmtpPort As Integer = ChildProcess.FreePort(), WebPort As Integer = ChildProcess.FreePort(), HttpPort As Integer = ChildProcess.FreePort()
        ' FW1's fourth and fifth fields hold the report and info addresses. The config also points
        ' SMTP without SSL at the SMTP process, sets the bot and chat IDs and an HTTP port with
        ' user "web", and gives an action URL with $ORT$ for the place.
        Using smtp As New ChildProcess("smtp " & SmtpPort & " ."), web As New ChildProcess("web " & WebPort & " . " & TetraControlTests.Pfx & " test"),
              srv As New ServerProcess(Config(Port).Replace("GRUPPE=FW1|Feuerwehr 1", "GRUPPE=FW1|Feuerwehr 1||bericht@fw1.example|info@fw1.example") &
                                       "SMTPSERVER=127.0.0.1" & vbLf & "SMTPPORT=" & SmtpPort & vbLf & "SMTPFROM=eva@fw1.example" & vbLf & "SMTPSSL=0" & vbLf &
                                       "TGRBOTID1=123456789:abcdefghijklmnopqrstuvw" & vbLf & "TGRCHATID1=-100200300" & vbLf &
                                       "HTTPSERVERPORT=" & HttpPort & vbLf & "USER=web|pw|4|key1|FW1" & vbLf &
                                       "NBXURL1=http://127.0.0.1:" & WebPort & "/nbx?id=1" & vbLf & "AKTIONURL1=http://127.0.0.1:" & WebPort & "/aktion?ort=$ORT$" & vbLf)
            web.WriteFile("api.telegram.org/x", "")
            ' The script writes its two arguments joined by "|" to aktion-ran, which shows how the
            ' server split them.
            File.WriteAllText(Path.Combine(srv.Dir, "aktion.sh"), "#!/bin/sh" & vbLf & "echo ""$1|$2"" > aktion-ran" & vbLf)
            ' The action file is appended as an absolute path followed by two placeholders.
            srv.WriteFile("server.cfg", srv.ReadFile("server.cfg") & "AKTIONFILE1=" & Path.Combine(srv.Dir, "aktion.sh") & " $ORT$ $STWTXT$" & vbLf)
            ' The script must be executable, and chmod needs a Unix host.
            Process.Start("chmod", "+x " & Path.Combine(srv.Dir, "aktion.sh")).WaitForExit()
            srv.Env("http_proxy") = "http://127.0.0.1:" & WebPort
            smtp.ExpectOutput("listening")
            web.ExpectOutput("listening")
            srv.Start(Port)
            Dim EID As String = Now.ToString("yyyyMMddHHmmss") & "ML"
            Using anna = Login(Port, "anna")
                anna.Expect("GRUPPEN|")
                anna.Send(Line(EID, "CL-anna", "16", Now.ToString("dd.MM.yy HH:mm:ss")))
                anna.Send(Line(EID, "CL-anna", "15", "B3 Scheunenbrand"))
                anna.Send(Line(EID, "CL-anna", "11", "Musterstadt"))
                anna.Send(Line(EID, "CL-anna", "42", "LF 1" & RS & "9" & RS & "A1" & RS & "61234567" & RS & "Angriff" & RS & "0"))
                anna.Send(Line(EID, "CL-anna", "51", "M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Feuer aus"))
                anna.Send(Line(EID, "CL-anna", "51", "M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Wasser marsch"))
                ' This repeats the "Wasser marsch" line with "-" in place of "+", which takes it
                ' back, so the report must not hold it.
                anna.Send(Line(EID, "CL-anna", "51", "M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Wasser marsch").Replace("|+|", "|-|"))
                ' Waiting for the echo ensures the lines above were handled before the report is
                ' asked for.
                anna.Expect("Feuer aus")
                ' A report on request (type 8) to the given address.
                anna.Send(Line(EID, "CL-anna", "08", "leiter@fw1.example"))
                Dim Report As String = Mail(smtp, "leiter@fw1.example")
                For Each Part In {"B3 Scheunenbrand", "Musterstadt", "LF 1", "Feuer aus"}
                    Assert.Contains(Part, Report)
                Next
                ' The chat line that was taken back is left out of the report.
                Assert.DoesNotContain("Wasser marsch", Report)
                ' The new incident's info mail to the group's info address.
                Assert.Contains("B3 Scheunenbrand", Mail(smtp, "info@fw1.example"))
                ' The chat line went to Telegram.
                web.ExpectOutput("GET api.telegram.org/bot123456789:abcdefghijklmnopqrstuvw/sendMessage?chat_id=-100200300&text=")
                Assert.Contains("Feuer", web.ReadFile("requests.log"))
            End Using
            ' A new incident from a feed runs the actions. The NBX notice goes only for an alarm
            ' that is newer than the program's start, which has a one-second grain here.
            Threading.Thread.Sleep(1100)
            ' The alarm is posted to the server's own HTTP port, with the user and password of the
            ' USER=web line.
            Dim Req As Net.HttpWebRequest = CType(Net.WebRequest.Create("http://127.0.0.1:" & HttpPort & "/einsatz.json?user=web&pw=pw"), Net.HttpWebRequest)
            ' No proxy is used, so the request goes straight to the server.
            Req.Proxy = Nothing
            Req.Method = "POST"
            ' The body reads like a polled alarm: an address of "street, town", coordinates, and
            ' the current Unix time.
            Dim b() As Byte = Text.Encoding.UTF8.GetBytes("{""id"":31,""title"":""TH Baum"",""address"":""Waldweg 1, Forstdorf"",""lat"":50.1,""lng"":8.6,""ts_create"":" & DateTimeOffset.UtcNow.ToUnixTimeSeconds & "}")
            Req.GetRequestStream.Write(b, 0, b.Length)
            Req.GetResponse.Close()
            ' $ORT$ is filled with the town from the address, "Forstdorf".
            web.ExpectOutput("GET 127.0.0.1/aktion?ort=Forstdorf")
            ' The NBX call gets "&gps=" appended to its URL.
            web.ExpectOutput("GET 127.0.0.1/nbx?id=1&gps=")
            ' The action file gets the incident's values as its arguments, one each.
            Assert.True(ChildProcess.WaitFor(Function() File.ReadAllText(Path.Combine(srv.Dir, "aktion-ran")) = "Forstdorf|TH Baum" & vbLf))
        End Using
    End Sub

    <Fact>
    Public Sub ReportBodyHoldsTheSectionsMailOptionenAskFor()
        ' This fixed ID is not built from the clock, so it cannot collide with an incident made at
        ' run time.
        Dim EID As String = "20991231235959BODY"
        ' Fills row 999 of the shared Paket table in this process with a group line, a unit, a
        ' person, a chat line and a withdrawn unit. The rows are cleared at the end.
        EVA_Server.ModGlobals.Paket(999, 0) = EID & "|01.01.99 10:00:00|S|111|+|FW1"
        EVA_Server.ModGlobals.Paket(999, 1) = EID & "|01.01.99 10:00:00|C|42|+|LF 1" & RS & "9" & RS & "A" & RS & "6123" & RS & "Angriff" & RS & "0"
        EVA_Server.ModGlobals.Paket(999, 2) = EID & "|01.01.99 10:00:00|C|43|+|Meier" & RS & "LF 1" & RS & "GF" & RS & "0" & RS & "0" & RS & ""
        EVA_Server.ModGlobals.Paket(999, 3) = EID & "|01.01.99 10:05:00|C|51|+|M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Feuer aus"
        EVA_Server.ModGlobals.Paket(999, 4) = EID & "|01.01.99 10:06:00|C|42|-|LF 2" & RS & "9" & RS & "A" & RS & "6124" & RS & "weg" & RS & "0"
        Dim E As New EVA_Server.EDokuClass With {.EID = EID, .StichwortText = "B3", .MeldenderName = "Huber", .MeldenderTelefon = "0123"}
        ' A Form1 is made only to call MailBodyFromEinsatz, and Using disposes it.
        Using f As New EVA_Server.Form1
            ' With Einheiten alone, the body lists LF 1 with its task but not the withdrawn LF 2,
            ' the person, the chat or the reporter.
            Dim Units As String = f.MailBodyFromEinsatz(E, EVA_Server.MailOptionen.Einheiten)
            Assert.Contains("LF 1 Angriff", Units)
            Assert.DoesNotContain("LF 2", Units)
            Assert.DoesNotContain("Meier", Units)
            Assert.DoesNotContain("Feuer aus", Units)
            Assert.DoesNotContain("Huber", Units)
            ' Alle brings every section, in the forms checked below.
            Dim All As String = f.MailBodyFromEinsatz(E, EVA_Server.MailOptionen.Alle)
            For Each Part In {"Stichwort: B3", "LF 1", "Meier (LF 1, GF)", "ELW > Alle: Feuer aus", "Meldender: Huber 0123"}
                Assert.Contains(Part, All)
            Next
        End Using
        ' Clearing the rows keeps other tests in this process from reading them.
        For i As Integer = 0 To 4
            EVA_Server.ModGlobals.Paket(999, i) = Nothing
        Next
    End Sub

End Class
