Imports EVAServer.Tests.ClientServerTests

''' <summary>
''' Polled feeds (FeuerSoftware, eMonitor) through the web stand-in, the XML folder import and
''' the auto file.
''' </summary>
Public Class FeedsTests

    ''' <summary>
    ''' Logs in as carl, waits a second for the incident lines a login brings, and counts those with
    ''' "|03|" and the keyword. The keyword is a plain substring, so "Kleinbrand*B1" must appear
    ''' literally.
    ''' </summary>
    Private Shared Function Incidents(ByVal Port As Integer, ByVal Keyword As String) As Integer
        Using c = Login(Port, "carl")
            c.Expect("GRUPPEN|")
            Threading.Thread.Sleep(1000)
            Return c.Lines.Where(Function(l) l.Contains("|03|") And l.Contains(Keyword)).Count
        End Using
    End Function

    <Fact>
    Public Sub FeuerSoftwareAndEMonitorOperationsBecomeIncidentsOnce()
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort(), WebPort As Integer = ChildProcess.FreePort()
        ' The config adds the status port and key, the operation feed key, an EMONITOR entry of
        ' two groups and a URL, and a 20-second interval.
        Using web As New ChildProcess("web " & WebPort & " . " & TetraControlTests.Pfx & " test"),
              srv As New ServerProcess(Config(Port) & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPTSTATUS=aafkey" & vbLf & "EDOKUXMLFILEGRPRI=FW1" & vbLf &
                                       "FEUERSOFTWAREKEY=fs-key-0123456789abcdefghij" & vbLf & "EMONITOR=FW1|FW1|http://127.0.0.1:" & WebPort & "/emonitor.xml" & vbLf & "XMLINTERVALL=20" & vbLf)
            ' The single operation has its Start in UTC with a "Z" suffix, so it counts as
            ' current.
            web.WriteFile("connectapi.feuersoftware.com/interfaces/public/operation", "[{""Id"":9001,""Keyword"":""B2 PKW"",""Facts"":""PKW brennt"",""Start"":""" & DateTime.UtcNow.ToString("s") & "Z"",""Number"":""E-100"",""Address"":{""Street"":""Bahnhofstr"",""HouseNumber"":""3"",""City"":""Musterstadt""}}]")
            ' The XML holds two incidents: the first dated now with unit LF 1 in status 3, the
            ' second without date or time. Its overview lists LF 2 in status 2, which belongs to
            ' no incident.
            web.WriteFile("127.0.0.1/emonitor.xml", "<?xml version=""1.0""?><Daten><Wartung>false</Wartung><Einsaetze><Einsatz><Referenz>2412-0815</Referenz><Stichwort>F1 Tonne</Stichwort>" &
                          "<Ort>Musterdorf</Ort><Strasse>Kirchweg</Strasse><Hausnummer>2</Hausnummer><Datum>" & Now.ToString("dd.MM.yyyy") & "</Datum><Zeit>" & Now.ToString("HH:mm:ss") & "</Zeit>" &
                          "<Einsatzmittel><Name>LF 1</Name><FMS>3</FMS><Status>3</Status><Zeit>" & Now.ToString("dd.MM.yyyy HH:mm:ss") & "</Zeit></Einsatzmittel></Einsatz>" &
                          "<Einsatz><Referenz>2412-0816</Referenz><Stichwort>H1 Oelspur</Stichwort><Ort>Musterdorf</Ort><Strasse>Feldweg</Strasse></Einsatz></Einsaetze>" &
                          "<Uebersicht><Einsatzmittel><Name>LF 2</Name><FMS>2</FMS><Status>2</Status><Zeit>" & Now.ToString("dd.MM.yyyy HH:mm:ss") & "</Zeit></Einsatzmittel></Uebersicht></Daten>")
            web.ExpectOutput("listening")
            ' The second column matches the unit names in the XML, so LF 1 and LF 2 are reported
            ' under their codes with the names Florian 1 and 2.
            srv.WriteFile("FMS.csv", "61234567;LF 1;Florian 1;Bem" & vbLf & "61234568;LF 2;Florian 2;Bem" & vbLf)
            srv.Env("http_proxy") = "http://127.0.0.1:" & WebPort
            srv.Start(Port)
            Using anna = Login(Port, "anna"), aaf As New LineClient(AAFPort, "aafkey")
                ' The 40-second waits cover the server's first poll of both feeds.
                anna.Expect("B2 PKW", 40)
                anna.Expect("|12|+|Kirchweg", 40)
                anna.Expect("|42|+|Florian 1")
                aaf.Expect(":FZ:|61234567|3|")
                ' LF 2 appears only in the overview, yet its status still reaches the status link.
                aaf.Expect(":FZ:|61234568|2|")
            End Using
            ' The next poll of both feeds makes no second incident.
            Assert.True(ChildProcess.WaitFor(Function() Text.RegularExpressions.Regex.Matches(web.Printed, "emonitor\.xml").Count >= 2, 60))
            Assert.Equal(1, Incidents(Port, "B2 PKW"))
            Assert.Equal(1, Incidents(Port, "F1 Tonne"))
            Assert.Equal(1, Incidents(Port, "H1 Oelspur"))
        End Using
    End Sub

    <Fact>
    Public Sub XMLFolderImportAndAutoFileBecomeIncidents()
        Dim Port As Integer = ChildProcess.FreePort(), AAFPort As Integer = ChildProcess.FreePort()
        ' Sets the auto file name and its group. The XML folder is appended below because it needs
        ' the server's own directory.
        Using srv As New ServerProcess(Config(Port) & "AAFLOCALPORT=" & AAFPort & vbLf & "KRYPTSTATUS=aafkey" & vbLf & "EDOKUXMLFILEGRPRI=FW1" & vbLf &
                                       "EDOKUAUTOFILE=AutoEinsatz.eva" & vbLf & "EDOKUAUTOFILEGRPRI=FW1" & vbLf & "XMLINTERVALL=20" & vbLf)
            ' Folder settings are absolute paths on this host: Mono does not resolve a relative
            ' one that ends in a backslash.
            srv.WriteFile("server.cfg", srv.ReadFile("server.cfg") & "EDOKUXMLDIR=" & Path.Combine(srv.Dir, "xml") & vbLf)
            ' The folder must exist before the server starts watching it.
            Directory.CreateDirectory(Path.Combine(srv.Dir, "xml"))
            srv.Start(Port)
            Using aaf As New LineClient(AAFPort, "aafkey")
                ' The file is written only after the start and after the status link is connected,
                ' so the import's notice can be seen.
                srv.WriteFile("xml/alarm.xml", "<?xml version=""1.0"" encoding=""ISO-8859-1""?>" & vbLf & "<Einsatz>" & vbLf & "<Referenz>R-1</Referenz>" & vbLf &
                              "<Stichwort>B1</Stichwort>" & vbLf & "<Einsatzart>Kleinbrand</Einsatzart>" & vbLf & "<Ort>Musterstadt</Ort>" & vbLf &
                              "<Strasse>Am Markt</Strasse>" & vbLf & "<Hausnummer>1</Hausnummer>" & vbLf & "</Einsatz>" & vbLf)
                ' ":EC:|" on the status link shows that the import made an incident.
                aaf.Expect(":EC:|", 40)
                ' The server deletes the file once it has read it.
                Assert.True(ChildProcess.WaitFor(Function() Not File.Exists(Path.Combine(srv.Dir, "xml", "alarm.xml"))))
            End Using
            Dim EID As String = Now.ToString("yyyyMMddHHmmss") & "AU"
            Using carl = Login(Port, "carl")
                carl.Expect("GRUPPEN|")
                ' A vehicle's second message is merged into its first, which has fewer fields.
                srv.WriteFile("AutoEinsatz.eva", String.Join(vbLf, {Line(EID, "LST", "16", Now.ToString("dd.MM.yy HH:mm:ss")), Line(EID, "LST", "15", "TH Tür öffnen"),
                                                                     Line(EID, "LST", "42", "LF 1" & RS & "9" & RS & "A1" & RS & "61234567" & RS & "Angriff" & RS & "0" & RS & "" & RS & "" & RS & "" & RS & ""),
                                                                     Line(EID, "LST", "42", "LF 1" & RS & "9" & RS & "A1" & RS & "61234567" & RS & "Angriff" & RS & "0" & RS & "" & RS & "" & RS & "" & RS & "" & RS & "" & RS & "")}) & vbLf)
                ' The auto file is deleted once it has been read.
                Assert.True(ChildProcess.WaitFor(Function() Not File.Exists(Path.Combine(srv.Dir, "AutoEinsatz.eva")), 40))
                ' The merged unit line is marked "&" where a new line has "+".
                carl.Expect("|42|&|LF 1")
            End Using
            ' The incident from the XML joins Einsatzart and Stichwort as "Kleinbrand*B1".
            Assert.Equal(1, Incidents(Port, "Kleinbrand*B1"))
            Assert.Equal(1, Incidents(Port, "TH Tür öffnen"))
        End Using
    End Sub

End Class
