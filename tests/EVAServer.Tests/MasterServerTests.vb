Imports EVAServer.Tests.ClientServerTests

''' <summary>
''' A server logs into its master, another instance, and incidents flow both ways.
''' </summary>
Public Class MasterServerTests

    <Fact>
    Public Sub IncidentsFlowBetweenServerAndMaster()
        Dim PortM As Integer = ChildProcess.FreePort(), PortS As Integer = ChildProcess.FreePort()
        ' The master gets its own ID, MST, and a user "slave" with no group. The second server
        ' logs in as that user with the master's key.
        Using m As New ServerProcess(Config(PortM).Replace("EIGENEID=SRV1", "EIGENEID=MST") & "USER=slave|pw|3|" & vbLf),
              s As New ServerProcess(Config(PortS) & "MASTERSERVERADDR=127.0.0.1" & vbLf & "MASTERSERVERPORT=" & PortM & vbLf &
                                      "MASTERSERVERKRYPT=clkey" & vbLf & "MASTERSERVERUSER=slave" & vbLf & "MASTERSERVERPASSWORT=pw" & vbLf)
            ' The master starts first, so the other server can reach it.
            m.Start(PortM)
            s.Start(PortS)
            Using onM = Login(PortM, "anna"), onS = Login(PortS, "carl")
                onM.Expect("GRUPPEN|")
                onS.Expect("GRUPPEN|")
                Dim EidS As String = Now.ToString("yyyyMMddHHmmss") & "S1", EidM As String = Now.ToString("yyyyMMddHHmmss") & "M1"
                ' The link comes up on a timer: the keyword is sent anew until it arrives.
                Dim Attempt As Integer = 0
                ' Each try sends the keyword anew with its count and waits 2 seconds on the
                ' master, for at most 60 seconds in all.
                Assert.True(ChildProcess.WaitFor(Function()
                                                     Attempt += 1
                                                     onS.Send(Line(EidS, "CL-carl", "15", "B2 Kleinbrand " & Attempt))
                                                     Return onM.WaitLine("B2 Kleinbrand", 2) IsNot Nothing
                                                 End Function, 60))
                ' The master's line must then reach carl's client on the other server, with both
                ' its ID and its text.
                onM.Send(Line(EidM, "CL-anna", "15", "TH1 Baum auf Straße"))
                onS.Expect(EidM & "|")
                onS.Expect("TH1 Baum auf Straße")
            End Using
        End Using
    End Sub

End Class
