''' <summary>
''' Vehicle status: the AAF server, the upstream AAF link between two instances and the FMS
''' server link to the decoder stand-in.
''' </summary>
Public Class VehicleStatusTests

    ''' <summary>
    ''' Fixed once, when the class is first used, in the dd.MM.yyyy HH:mm:ss form of status lines;
    ''' sends that need the current time build it again with Now.
    ''' </summary>
    Private Shared ReadOnly Time As String = Now.ToString("dd.MM.yyyy HH:mm:ss")

    ''' <summary>
    ''' Every instance gets the client key clkey and the AAF key aafkey, which all LineClients here
    ''' use; Extra is appended as given, so each of its entries must end with its own vbLf.
    ''' </summary>
    Private Shared Function Config(ByVal Port As Integer, ByVal AAFPort As Integer, Optional ByVal Extra As String = "") As String
        Return "SERVERPORT=" & Port & vbLf & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPT=clkey" & vbLf & "KRYPTSTATUS=aafkey" & vbLf & Extra
    End Function

    <Fact>
    Public Sub AAFClientsGetStatusAndPositionsFilteredByTheirID()
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort()
        ' With UIDAAF=wache;^61 the test expects a client that sends the ID wache to receive lines
        ' for 61234567 and none for 71234567.
        Using srv As New ServerProcess(Config(Port, AAFPort, "UIDAAF=wache;^61" & vbLf))
            ' Start waits on the AAF port rather than the client port, since this test only uses
            ' the AAF server.
            srv.Start(AAFPort)
            ' Connections reset by their peer before the server takes them leave it running.
            For i As Integer = 1 To 50
                Dim r As New Net.Sockets.TcpClient("127.0.0.1", AAFPort)
                ' A linger time of zero makes Close send a reset instead of a normal close, so
                ' each of the 50 connections is dropped abruptly by its peer.
                r.LingerState = New Net.Sockets.LingerOption(True, 0)
                r.Close()
            Next
            Using sender As New LineClient(AAFPort, "aafkey"), all As New LineClient(AAFPort, "aafkey"), wache As New LineClient(AAFPort, "aafkey")
                wache.Send(":ID:|wache")
                ' The pause gives the server time to take wache's ID before any status line is
                ' sent, so the filter is already in force for all three lines.
                Threading.Thread.Sleep(1000)
                sender.Send(":FZ:|71234567|2|" & Time)
                sender.Send(":FZ:|61234567|3|" & Time)
                sender.Send(":FP:|61234567|8.5|50.1")
                all.Expect(":FZ:|71234567|2|")
                all.Expect(":FZ:|61234567|3|")
                all.Expect(":FP:|61234567|8.5")
                wache.Expect(":FZ:|61234567|3|")
                ' The filter is checked by absence: 71234567 was sent before 61234567, so once the
                ' later line has reached wache, an unfiltered earlier one would already be in
                ' Lines.
                Assert.Empty(wache.Lines.Where(Function(l) l.Contains("71234567")))
            End Using
            ' A new client gets the current states and positions; a position query returns the
            ' stored ones again.
            Using late As New LineClient(AAFPort, "aafkey")
                late.Expect(":FZ:|61234567|3|")
                late.Expect(":FP:|61234567|8.5")
                ' Exactly two lines with the stored position are required: one sent on connect and
                ' one answering this query.
                late.Send(":FP:|??|300|0")
                Assert.True(ChildProcess.WaitFor(Function() late.Lines.ToArray.Count(Function(l) l.StartsWith(":FP:|61234567|8.5")) = 2))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UpstreamLinkRelaysStatusBothWays()
        Dim PortA As Integer = ChildProcess.FreePort(), AAFA As Integer = ChildProcess.FreePort()
        Dim PortB As Integer = ChildProcess.FreePort(), AAFB As Integer = ChildProcess.FreePort()
        ' B's upstream link points at A's AAF port with A's AAF key, so A's AAF clients see B's
        ' link as one more client.
        Using a As New ServerProcess(Config(PortA, AAFA)),
              b As New ServerProcess(Config(PortB, AAFB, "UPSTREAMAAFSERVERADDR=127.0.0.1" & vbLf & "UPSTREAMAAFSERVERPORT=" & AAFA & vbLf &
                                                         "UPSTREAMAAFSERVERMODE=2" & vbLf & "UPSTREAMAAFSERVERKRYPT=aafkey" & vbLf))
            ' A must listen before B starts, so that B's link has a server to connect to.
            a.Start(AAFA)
            b.Start(AAFB)
            Using ca As New LineClient(AAFA, "aafkey"), cb As New LineClient(AAFB, "aafkey")
                ' B's link shows up as a second AAF client of A.
                Assert.True(ChildProcess.WaitFor(Function()
                                                     ' The line is sent again on each round with a fresh
                                                     ' time, since lines sent before B's link is up are
                                                     ' not relayed; each round waits 1 second at A, for
                                                     ' up to 60 seconds in all.
                                                     cb.Send(":FZ:|61111111|3|" & Now.ToString("dd.MM.yyyy HH:mm:ss"))
                                                     Return ca.WaitLine(":FZ:|61111111|3|", 1) IsNot Nothing
                                                 End Function, 60))
                ' The opposite direction: a line sent to A must come out at B's client.
                ca.Send(":FZ:|62222222|4|" & Time)
                cb.Expect(":FZ:|62222222|4|")
            End Using
            ' A restarted upstream server gets the link back at the next connect tick.
            a.Stop()
            ' The restart reuses the same folder and config, so A listens on the same AAF port
            ' again.
            a.Start(AAFA)
            Using ca As New LineClient(AAFA, "aafkey"), cb As New LineClient(AAFB, "aafkey")
                ca.Send(":FZ:|62222222|2|" & Now.ToString("dd.MM.yyyy HH:mm:ss"))
                ' 45 seconds instead of the default 20 leave B's link time to connect again.
                cb.Expect(":FZ:|62222222|2|", 45)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub FMSDecoderTelegramsReachAAFClientsAndSurviveARestart()
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort(), FMSPort As Integer = ChildProcess.FreePort()
        Using fms As New ChildProcess("fms " & FMSPort),
              srv As New ServerProcess(Config(Port, AAFPort, "FMSSERVERADR=127.0.0.1" & vbLf & "FMSSERVERPORT=" & FMSPort & vbLf & "CRUPW=pw1" & vbLf & "FMSFILTERORG=6" & vbLf))
            ' Only 61234567 is listed as a vehicle; together with FMSFILTERORG=6 the test expects
            ' telegrams for 71234567 to go nowhere.
            srv.WriteFile("FMS.csv", "61234567;LF 1;Florian 1;Bem" & vbLf)
            fms.ExpectOutput("listening")
            srv.Start(AAFPort)
            Using aaf As New LineClient(AAFPort, "aafkey")
                fms.ExpectOutput("PASS:pw1")
                ' Tab-separated telegram with the key in the second field and the status in the
                ' seventh.
                fms.Send("FMSTlg" & vbTab & "71234567" & vbTab & "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "3" & vbTab & "e" & vbTab & "0")
                fms.Send("FMSTlg" & vbTab & "61234567" & vbTab & "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "3" & vbTab & "e" & vbTab & "0")
                aaf.Expect(":FZ:|61234567|3|")
                ' Status 10 carries the position in 8 hex characters.
                fms.Send("FMSTlg" & vbTab & "61234567" & vbTab & "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "10" & vbTab & "e" & vbTab & "0" & vbTab & "f" & vbTab & "g" & vbTab & "h" & vbTab & "i" & vbTab & "12345673")
                ' The regex pins the position to the first four decimals of each coordinate and
                ' leaves the last two free.
                Assert.Matches(":FP:\|61234567\|8\.6868\d\d\|50\.6857\d\d\|", aaf.Expect(":FP:"))
                ' Checked after a later telegram for 61234567 has arrived, so a forwarded 71234567
                ' line would already be present.
                Assert.Empty(aaf.Lines.Where(Function(l) l.Contains("71234567")))
                ' The same position from a Crusader decoder, its hex in apostrophes.
                aaf.Lines.Clear()
                ' Fields joined by #![]!#: the key is third, the status 10 fourth, and the hex in
                ' apostrophes inside the last field.
                fms.Send(String.Join("#![]!#", {"x", "y", "61234567", "10", "a", "false", "b", "c", "d", "e", "f", "EGLOF_GPSINFO : '12345673'"}))
                ' The same hex must give the same coordinates as in the tab-separated form.
                Assert.Matches(":FP:\|61234567\|8\.6868\d\d\|50\.6857\d\d\|", aaf.Expect(":FP:"))
                fms.Send("FMSTlg" & vbTab & "61234567" & vbTab & "a" & vbTab & "b" & vbTab & "c" & vbTab & "d" & vbTab & "6" & vbTab & "e" & vbTab & "0")
                aaf.Expect(":FZ:|61234567|6|")
            End Using
            ' The state, with the time of status 6 as its last field, is kept over a restart.
            srv.Stop()
            ' Stop kills the program; the restart reads its state from the same folder.
            srv.Start(AAFPort)
            Using aaf As New LineClient(AAFPort, "aafkey")
                ' Split on "|" gives the fields; index 10, the eleventh field, is required to
                ' begin with today's date in dd.MM.yyyy form.
                Assert.StartsWith(Now.ToString("dd.MM.yyyy"), aaf.Expect(":FZ:|61234567|6|").Split("|"c)(10))
            End Using
        End Using
    End Sub

End Class
