''' <summary>
''' The client port: login, incident records with group rights, deletion and restart, through
''' the started program as its clients speak to it.
''' </summary>
Public Class ClientServerTests

    ''' <summary>
    ''' RS is the ASCII record separator that splits one value into sub-fields, such as user and
    ''' password in a login line or the parts of a chat line.
    ''' </summary>
    Public Shared ReadOnly RS As String = ChrW(30)
    ''' <summary>
    ''' Stamp is taken once, so every line built by Line in a run carries the same time, in the
    ''' two-digit-year form the other lines in these tests also use.
    ''' </summary>
    Private Shared ReadOnly Stamp As String = Now.ToString("dd.MM.yy HH:mm:ss")

    ''' <summary>
    ''' Builds the server.cfg text, one KEY=value per line: two groups, and three users, of whom
    ''' anna and carl are in FW1 and ben is in FW2. KRYPT must equal the key Login builds its
    ''' LineClient with, or the server cannot read the lines.
    ''' </summary>
    Public Shared Function Config(ByVal Port As Integer) As String
        Return "SERVERPORT=" & Port & vbLf & "KRYPT=clkey" & vbLf & "EIGENEID=SRV1" & vbLf & "LÖSCHCODE=1234" & vbLf &
            "GRUPPE=FW1|Feuerwehr 1" & vbLf & "GRUPPE=FW2|Feuerwehr 2" & vbLf &
            "USER=anna|geheim|2|FW1" & vbLf & "USER=carl|geheim|2|FW1" & vbLf & "USER=ben|geheim|2|FW2" & vbLf
    End Function

    ''' <summary>
    ''' Builds one protocol line of six pipe-separated fields: incident ID, Stamp, client ID, type
    ''' code, "+" and the value. For example, Line("X", "CL9", "99", "x") gives
    ''' "X|&lt;Stamp&gt;|CL9|99|+|x". Other tests swap "+" for "-" to take a line back.
    ''' </summary>
    Public Shared Function Line(ByVal EID As String, ByVal ClientID As String, ByVal Typ As String, ByVal Value As String) As String
        Return EID & "|" & Stamp & "|" & ClientID & "|" & Typ & "|+|" & Value
    End Function

    ''' <summary>
    ''' Sends the login line without waiting for a reply, so each caller Expects "GRUPPEN|" or a
    ''' refusal itself. The client ID defaults to "CL-" plus the user name, which is the ID later
    ''' lines such as "CL-anna" reuse.
    ''' </summary>
    Public Shared Function Login(ByVal Port As Integer, ByVal User As String, Optional ByVal Password As String = "geheim", Optional ByVal ClientID As String = "") As LineClient
        Dim c As New LineClient(Port, "clkey")
        ' User and password travel as one value, joined by RS.
        c.Send(Line("LOGIN", If(ClientID = "", "CL-" & User, ClientID), "04", User & RS & Password))
        Return c
    End Function

    <Fact>
    Public Sub LoginRules()
        Dim Port As Integer = ServerProcess.FreePort()
        Using srv As New ServerProcess(Config(Port))
            srv.Start(Port)
            ' Three connections are open at once: a good login, a wrong password, and a client
            ' that sends a line without logging in.
            Using anna = Login(Port, "anna"), wrong = Login(Port, "ben", "falsch"), stranger As New LineClient(Port, "clkey")
                ' A good login is answered with the group list, where anna's entry joins her group
                ' ID and its name with RS.
                Assert.Contains("|07|+|FW1" & RS & "Feuerwehr 1", anna.Expect("GRUPPEN|"))
                wrong.Expect("UNAUTHORIZED")
                ' After UNAUTHORIZED the server closes the connection, which Expect reports as
                ' "<closed>".
                wrong.Expect("<closed>")
                ' A client that has not logged in gets UNAUTHORIZED-PLSAUTH for any line, whatever
                ' its type.
                stranger.Send(Line("X", "CL9", "99", "x"))
                Assert.Contains("UNAUTHORIZED-PLSAUTH", stranger.Expect("UNAUTHORIZED"))
            End Using
            ' The demo allows three connections: the fourth login is refused, also for a client ID
            ' that is part of a counted one.
            Dim Clients As New List(Of LineClient)
            ' Each login waits for its group list before the next starts, so all three are counted
            ' before the fourth login tries.
            For Each u In {"anna", "carl", "ben"}
                Clients.Add(Login(Port, u))
                Clients.Last.Expect("GRUPPEN|")
            Next
            Using fourth = Login(Port, "anna", , "CL")
                fourth.Expect("MAXCONN")
            End Using
            ' Closing them before the server stops keeps the connections from outliving it.
            Clients.ForEach(Sub(c) c.Dispose())
        End Using
    End Sub

    <Fact>
    Public Sub RecordsFollowGroupRightsSurviveRestartAndAreDeleted()
        Dim Port As Integer = ServerProcess.FreePort()
        ' The ID is built from the clock plus "CL1", so each run makes a new incident with its own
        ' file.
        Dim EID As String = Now.ToString("yyyyMMddHHmmss") & "CL1"
        Using srv As New ServerProcess(Config(Port))
            srv.Start(Port)
            Using anna = Login(Port, "anna"), carl = Login(Port, "carl"), ben = Login(Port, "ben")
                ' All three logins must finish before anna sends anything, or carl could miss the
                ' broadcast and ben could miss the chance to be refused.
                For Each c In {anna, carl, ben}
                    c.Expect("GRUPPEN|")
                Next
                anna.Send(Line(EID, "CL-anna", "16", Stamp))
                anna.Send(Line(EID, "CL-anna", "15", "B3 Wohnhausbrand"))
                anna.Send(Line(EID, "CL-anna", "11", "Musterstadt"))
                ' The server answers the new incident with a type 111 line naming FW1, anna's
                ' group. This is the group whose rights decide who may read the incident and write
                ' to it.
                Assert.Contains("FW1", anna.Expect("|111|"))
                anna.Expect("|15|+|B3 Wohnhausbrand")
                ' carl is in the same group, so he receives anna's lines as well.
                carl.Expect("|11|+|Musterstadt")
                ' ben is in FW2 and has no rights on an FW1 incident, so his write is refused.
                ben.Send(Line(EID, "CL-ben", "12", "Hauptstraße"))
                ben.Expect("NOACCESS")
                ' Apart from the refusal, ben received no line of the incident at all.
                Assert.Empty(ben.Lines.Where(Function(l) l.StartsWith(EID) And Not l.Contains("NOACCESS")))
                ' Chat reaches the others; type 1 sends the whole incident.
                anna.Send(Line(EID, "CL-anna", "51", "M" & RS & "x" & RS & "ELW" & RS & "Alle" & RS & "Lage unter Kontrolle"))
                carl.Expect("Lage unter Kontrolle")
                ' A second connection as carl gets the whole open incident in one line on login,
                ' with its values joined by RS.
                Using dora = Login(Port, "carl")
                    dora.Expect("B3 Wohnhausbrand" & RS & "Musterstadt")
                    ' The login lets waiting requests in (DoEvents) before it ends by setting the
                    ' client's incident to "Kein Einsatz"; the second request comes after that.
                    For n As Integer = 1 To 2
                        ' Each type 1 request must deliver the place line once more, so the count
                        ' rises to 1 and then 2. ToArray copies Lines so the count is not taken
                        ' while the list grows.
                        dora.Send(Line(EID, "CL-carl", "1", EID))
                        Assert.True(ChildProcess.WaitFor(Function() dora.Lines.ToArray.Count(Function(l) l.Contains("|11|+|Musterstadt")) = n))
                    Next
                End Using
                ' Peers on the same incident are told when a client leaves.
                anna.Expect("|CL-carl|90|-|")
            End Using
            ' The incident was saved under its ID in the Einsätze folder of the server's
            ' directory.
            Assert.NotEmpty(Directory.GetFiles(Path.Combine(srv.Dir, "Einsätze"), EID & ".*"))

            ' The server restarts on the same folder and port, so the incident can only come back
            ' from that file.
            srv.Stop()
            srv.Start(Port)
            Using anna = Login(Port, "anna")
                anna.Expect(EID & "|")
                ' The value is "----" followed by the LÖSCHCODE from Config, and it is sent after
                ' the restart so that the deletion acts on the reloaded incident.
                anna.Send(Line(EID, "CL-anna", "10", "----1234"))
                anna.Expect("|10|+|----1234")
            End Using
            ' carl is in FW1 and would see the incident if it still existed. The one-second sleep
            ' gives the server time to send anything it has.
            Using carl = Login(Port, "carl")
                carl.Expect("GRUPPEN|")
                Threading.Thread.Sleep(1000)
                Assert.Empty(carl.Lines.Where(Function(l) l.StartsWith(EID)))
            End Using
        End Using
    End Sub

End Class
