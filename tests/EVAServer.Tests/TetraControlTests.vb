''' <summary>
''' The TETRA control link, plain and TLS, to the gateway stand-in: radio and status frames
''' reach the AAF clients; losing the link resets the devices.
''' </summary>
Public Class TetraControlTests

    Public Shared ReadOnly Pfx As String = Path.GetFullPath(Path.Combine(Path.GetDirectoryName(GetType(TetraControlTests).Assembly.Location), "..", "..", "..", "..", "..", "stubs", "certs", "localhost.pfx"))

    Private Shared Sub LinkCarriesRadioAndStatusFrames(ByVal Tls As Boolean)
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort(), TCPort As Integer = ChildProcess.FreePort()
        Using gw As New ChildProcess("tetra " & TCPort & If(Tls, " " & Pfx & " test", "")),
              srv As New ServerProcess("SERVERPORT=" & Port & vbLf & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPTSTATUS=aafkey" & vbLf &
                                       "TETRACONTROLSERVERADDR=localhost" & vbLf & "TETRACONTROLSERVERPORT=" & TCPort & vbLf & If(Tls, "TETRACONTROLSERVERSSL=1" & vbLf, ""))
            srv.WriteFile("FMS.csv", "61234567;LF 1;Florian 1;Bem" & If(Tls, ";;;;2345678", "") & vbLf)
            gw.ExpectOutput("listening")
            srv.Start(AAFPort)
            Using aaf As New LineClient(AAFPort, "aafkey")
                gw.ExpectOutput("GET /live.json HTTP/1.1")
                gw.ExpectOutput("upgraded")
                Threading.Thread.Sleep(500)
                gw.Send("{""type"":""radio"",""radioID"":1,""radioName"":""MRT 1"",""active"":1,""mode"":2,""GSSI"":""1001"",""GSSIname"":""TG Wache""}")
                Assert.Contains("MRT 1", aaf.Expect(":KA:"))
                gw.Send("{""type"":""status"",""status"":""3"",""srcSSI"":""61234567"",""ts"":""\/Date(" & DateTimeOffset.UtcNow.ToUnixTimeMilliseconds & ")\/"",""radioID"":1}")
                aaf.Expect(":FZ:|61234567|3|")
                ' A radio's ISSI stands for its vehicle in FMS.csv; the plain run adds it while the
                ' program runs, and the changed file is read again. A position of an unknown key
                ' is only passed on; a status would make the ISSI a vehicle of its own.
                If Not Tls Then srv.WriteFile("FMS.csv", "61234567;LF 1;Florian 1;Bem;;;;2345678" & vbLf)
                Assert.True(ChildProcess.WaitFor(Function()
                                                     gw.Send("{""type"":""pos"",""srcSSI"":""2345678"",""Lat"":50.1,""Lon"":8.6}")
                                                     Return aaf.WaitLine(":FP:|61234567|8.6", 1) IsNot Nothing
                                                 End Function, 70))
                gw.Send("{""type"":""status"",""status"":""4"",""srcSSI"":""2345678"",""ts"":""\/Date(" & DateTimeOffset.UtcNow.ToUnixTimeMilliseconds & ")\/"",""radioID"":1}")
                aaf.Expect(":FZ:|61234567|4|")
                aaf.Lines.Clear()
                gw.Stop()
                Assert.DoesNotContain("MRT 1", aaf.Expect(":KA:"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub PlainLinkCarriesRadioAndStatusFrames()
        LinkCarriesRadioAndStatusFrames(False)
    End Sub

    <Fact>
    Public Sub TlsLinkCarriesRadioAndStatusFrames()
        LinkCarriesRadioAndStatusFrames(True)
    End Sub

End Class
