Imports System.Net.Sockets

Public Class StartTests

    <Fact>
    Public Sub ProgramStartsAndListensOnClientAndAAFPorts()
        ' FreePort binds port 0 and releases it at once, so each port is only known to be free at
        ' that moment and must be handed to the server before another program takes it.
        Dim Port As Integer = ServerProcess.FreePort(), AAFPort As Integer = ServerProcess.FreePort()
        Using srv As New ServerProcess("SERVERPORT=" & Port & vbLf & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPT=k1" & vbLf & "KRYPTSTATUS=k2" & vbLf)
            srv.Start(Port)
            Using c As New TcpClient("127.0.0.1", AAFPort)
                Assert.True(c.Connected)
            End Using
            ' Launch runs the program with srv.Dir as its working directory, so the Einsätze
            ' folder the test expects is looked for there, polled for up to 20 seconds.
            Assert.True(ServerProcess.WaitFor(Function() Directory.Exists(Path.Combine(srv.Dir, "Einsätze"))))
        End Using
    End Sub

End Class
