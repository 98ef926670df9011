' Runs the form's periodic jobs on three timers and handles deleting and exporting an Einsatz.
' Timer1 re-broadcasts recently changed Einsatz entries from EListe, expires the active
' EinsatzAkt, enforces the demo time limit and saves vehicle status. TimerKeepalive keeps the
' listener and every outbound connection alive, drops silent clients from ClColl and reloads the
' config and FMS files when they change on disk. TimerAutoFileCheck polls the external sources at
' the XMLIntervall pace. EinsatzLoeschen removes an entry from disk, EListe and Paket, then tells
' clients and the master that it is gone.
Imports System.IO
Imports System.Threading
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Data.OleDb

Partial Public Class Form1

    Inherits System.Windows.Forms.Form



    ''' <summary>
    ''' Nearly every step sits inside an empty Catch, so a failure on one entry or job is dropped
    ''' silently and the rest of the tick still runs.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        Try
            ' The flag is cleared before the loop, so a change made while the loop runs sets it
            ' again and is sent on the next tick.
            If EinsatzListeAktualisiert > 0 Then
                EinsatzListeAktualisiert = 0
                For i As Integer = LBound(EListe) To UBound(EListe)
                    Try
                        If Not EListe(i) Is Nothing Then
                            ' An entry qualifies if it began less than MaxAlterPaket hours ago, or
                            ' if it has not ended yet (ZeitEnde before ZeitBeginn) and began less
                            ' than four times that long ago. With MaxAlterPaket = 24, a closed
                            ' entry is sent for 24 hours and an open one for 96 hours.
                            If Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterPaket Or (EListe(i).ZeitEnde < EListe(i).ZeitBeginn And Now.Subtract(EListe(i).ZeitBeginn).TotalHours < MaxAlterPaket * 4) Then
                                ' Only entries updated in the last 600 seconds (10 minutes) are
                                ' broadcast, so an old entry is not resent on every change to the
                                ' list.
                                If Now.Subtract(EListe(i).ZeitUpdate).TotalSeconds < 600 Then
                                    ' An entry with no primary group goes to every client.
                                    ' Otherwise the grouped overload is used, with the read-write
                                    ' and read-only group lists prefixed by "$" and a final field
                                    ' of "0" instead of "2".
                                    If EListe(i).GruppePri = "" Then
                                        s.SendToAllClients(EListe(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "+" & Delimiter _
                                                       & EListe(i).EinsatzNr & Delimiter2 _
                                                       & EListe(i).StichwortText & Delimiter2 _
                                                       & EListe(i).Ort & Delimiter2 _
                                                       & EListe(i).Strasse & Delimiter2 _
                                                       & EListe(i).Hausnummer & Delimiter2 _
                                                       & EListe(i).Text & Delimiter2 _
                                                       & EListe(i).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 _
                                                       & EListe(i).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") & Delimiter & "2" & vbCrLf, True, edServerKey)
                                    Else
                                        s.SendToAllClients(EListe(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "+" & Delimiter _
                                                   & EListe(i).EinsatzNr & Delimiter2 _
                                                   & EListe(i).StichwortText & Delimiter2 _
                                                   & EListe(i).Ort & Delimiter2 _
                                                   & EListe(i).Strasse & Delimiter2 _
                                                   & EListe(i).Hausnummer & Delimiter2 _
                                                   & EListe(i).Text & Delimiter2 _
                                                   & EListe(i).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter2 _
                                                   & EListe(i).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") & Delimiter & "0" & vbCrLf _
                                                   , EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO, edServerKey, 3, 0)
                                    End If
                                    ' Pauses briefly between sends while the list is walked.
                                    Sleep(1)
                                End If
                            End If
                            ' Permission changes are passed to master clients even when the entry
                            ' failed the age checks above. The flag is cleared first so the change
                            ' is sent only once.
                            If EListe(i).PermissionChanged = True Then
                                EListe(i).PermissionChanged = False
                                SendeEinsatzToMasterClients(EListe(i).EID, EListe(i).GruppePri, "$" + EListe(i).GruppenRW, "$" + EListe(i).GruppenRO)
                            End If
                        End If
                    Catch ex As Exception
                    End Try
                Next
            End If
            ' An active Einsatz expires 60 minutes after its Zeit. The file-check timer then
            ' returns to its normal pace, but only when XMLIntervall is at least 20000.
            If EinsatzAkt.Aktiv = 1 Then
                If Now.Subtract(EinsatzAkt.Zeit).TotalMinutes > 60 Then
                    EinsatzAkt = New EinsatzClass
                    EinsatzAkt.Aktiv = 0
                    If XMLIntervall >= 20000 Then TimerAutoFileCheck.Interval = XMLIntervall
                End If
            End If

        Catch ex As Exception

        End Try

        If DemoMode > 0 Then
            ' TimeCheck is set to Now at the end of each tick, so this compares the clock with the
            ' previous tick. The demo ends when its run time is used up or when the clock jumps by
            ' more than 15 minutes in either direction.
            If Now.Subtract(StartTime).TotalMinutes > DemoRunTime Or Math.Abs(Now.Subtract(TimeCheck).TotalMinutes) > 15 Then
                Try
                    If s.Open Then s.Close()
                    If sAAF.Open Then sAAF.Close()
                Catch Excp As Exception
                End Try
                ' The ports are zeroed and the timer stopped before the message box appears, so
                ' the keepalive tick does not reopen the listener while the dialog is open.
                LocalPort = 0
                AAFLocalPort = 0
                Timer1.Enabled = False
                MessageBox.Show("Diese Test-Version von " & AppName & " wird jetzt beendet.", AppName + " DEMO", MessageBoxButtons.OK, MessageBoxIcon.Warning, MessageBoxDefaultButton.Button1)
                End
            End If
        End If

        TimeCheck = Now

        ' Vehicle status is saved only when the last status change happened within one timer
        ' interval, which means the tick just after a change.
        If Now.Subtract(StatusLetzterTimestamp).TotalMilliseconds <= Timer1.Interval Then
            SaveFzgStatus()
        End If
    End Sub


    Private Sub TimerKeepalive_Tick(sender As Object, e As EventArgs) Handles TimerKeepalive.Tick
        Dim Clients As List(Of String)

        ' SystemShutdown is reset on every keepalive tick.
        SystemShutdown = False

        If LocalPort > 0 Then
            Try
                ' A listener that is not open is restarted on its port. An open one gets a
                ' keepalive record instead, whose ID is the current timestamp followed by "KA".
                If Not s.Open Then
                    s.Listen(LocalPort)
                Else
                    s.SendToAllClients(Now.ToString("yyyyMMddHHmmss") & "KA" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "99" & Delimiter & "+" & Delimiter & "Status 3 IT" & vbCrLf, False, edServerKey)
                End If
            Catch ex As Exception
            End Try
        End If


        Try
            Dim CheckClients, TimeOutFMS As Integer
            CheckClients = 0
            ' Each client's timeout depends on its AuthLevel. Clients at level 0 get 180 seconds,
            ' all others 900.
            TimeOutFMS = 1200
            Clients = New List(Of String)
            '******** Einsätze/Status == Client
            If ClColl.Count > 0 Then
                For i As Integer = 0 To ClColl.Count - 1
                    If ClColl(i).IPPort <> "" Then
                        Try
                            If ClColl(i).AuthLevel = 0 Then
                                TimeOutFMS = 180
                            Else
                                TimeOutFMS = 900
                            End If
                            ' A client is dropped only when it has been silent longer than its
                            ' timeout but less than 24 hours. For example, a level-0 client last
                            ' heard from 200 seconds ago is kicked, while one silent for 30 hours
                            ' is left alone.
                            If Now.Subtract(ClColl(i).TimeUpdate).TotalSeconds > TimeOutFMS And Now.Subtract(ClColl(i).TimeUpdate).TotalHours < 24 Then
                                CheckClients = 1
                                s.KickClientIPPort(ClColl(i).IPPort)
                                Clients.Add(ClColl(i).IPPort)
                            End If
                        Catch ex As Exception
                        End Try
                    End If
                Next
            End If
            '******** FMS löschen
            If CheckClients > 0 Then
                ' Removal happens in a second pass that looks up each index by IPPort. Removing
                ' entries inside the indexed loop above would shift the positions still to be
                ' visited.
                If Clients.Count > 0 Then
                    Try
                        For Each clL As String In Clients
                            Dim z As Integer = ClListeIndex(clL)
                            If z > -1 Then
                                ClColl.RemoveAt(z)
                            End If
                        Next
                    Catch ex As Exception
                    End Try
                End If
            End If
            '******** FMS-Liste updaten
            If CheckClients > 0 Then
                ' The client list view is rebuilt only when at least one client was kicked on this
                ' tick.
                UpdateClientListView()
            End If
        Catch ex As Exception
        End Try

        '******** WinSysStat
        If AAFLocalPort > 0 Then
            If sAAF.ClientCount > 0 Then
                Try
                    Dim geraete As String = ""
                    ' Devices in slots 1 to 4 with an Idx above 0 are appended to the keepalive,
                    ' each after a Delimiter.
                    For i As Integer = 1 To 4
                        If TCgeraet(i).Idx > 0 Then
                            geraete = geraete & Delimiter & TCgeraet(i).ToString
                        End If
                    Next
                    sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New Globalization.CultureInfo("de-DE")) & geraete & vbCrLf, AAFServerKey))
                Catch ex As Exception
                End Try
            End If
        End If
        '******** AAF ShareClient
        Try
            ' An upstream keepalive is sent only when UpstreamAAFServerMode is above 1. It is
            ' encrypted with the upstream key, and the line break is added after encryption.
            If UpstreamAAFServerMode > 1 Then
                UpstreamAAFSendData(Encrypt(":KA:" & Delimiter & EigeneID & Delimiter, AAFUpstreamServerKey) & vbCrLf)
            End If

            If Not MasterCl Is Nothing Then
                If MasterCl.IsConnected Then
                    Dim locSend As String = Now.ToString("yyyyMMddHHmmss") + "KA" + ModGlobals.Delimiter + Now.ToString("dd.MM.yy HH:mm:ss") + ModGlobals.Delimiter + EigeneID + ModGlobals.Delimiter + "99" + ModGlobals.Delimiter + "+" + ModGlobals.Delimiter + "KEEPALIVE"
                    MasterCl.SendData(Encrypt(locSend, MasterServerKey) & vbCrLf)
                End If
            End If

            If Not TCCl Is Nothing Then
                ' The two TC clients get their ping with False as the second argument, while the
                ' three WSS clients below pass True.
                If TCCl.IsConnected Then TCCl.SendDataByte(WSSencodePing("eLIONserver", False))
            End If
            If Not TCClS Is Nothing Then
                If TCClS.IsConnected Then TCClS.SendDataByte(WSSencodePing("eLIONserver", False))
            End If
            If Not WSSCl1 Is Nothing Then
                If WSSCl1.IsConnected Then WSSCl1.SendDataByte(WSSencodePing("eLIONserver", True))
            End If
            If Not WSSCl2 Is Nothing Then
                If WSSCl2.IsConnected Then WSSCl2.SendDataByte(WSSencodePing("eLIONserver", True))
            End If
            If Not WSSCl3 Is Nothing Then
                If WSSCl3.IsConnected Then WSSCl3.SendDataByte(WSSencodePing("eLIONserver", True))
            End If
        Catch ex As Exception
        End Try


        Try
            ' The file is reloaded whenever its LastWriteTime differs from the stored time. Errors
            ' such as a missing file are swallowed, so the old settings stay in force.
            Dim ConfigSysFile As New FileInfo(FileNameConfigFull)
            If ConfigSysFile.LastWriteTime <> FileConfigTime Then LoadConfig(FileNameConfigFull)
        Catch ex As Exception
        End Try
        Try
            Dim FMSSysFile As New FileInfo(FileNameFMS)
            If FMSSysFile.LastWriteTime <> FileFMSTime Then LoadFMS(FileNameFMS)
        Catch ex As Exception
        End Try
        '******** Neue Adresse für AutoConnect irgendwo im Netzwerk?!
        If ServerPort > 1 Then
            If ServerAdr <> "" Then
                ' Sends a single-space message, but only when a server port above 1 and an address
                ' are both configured.
                ServerFMSSendData(" ")
            End If
        End If
    End Sub

    Private Sub TimerAutoFileCheck_Tick(sender As Object, e As EventArgs) Handles TimerAutoFileCheck.Tick
        Dim locTmr As Integer

        ' A non-positive XMLIntervall turns polling off completely. The timer disables itself and
        ' stays off until something else enables it.
        If XMLIntervall <= 0 Then
            TimerAutoFileCheck.Enabled = False
            Return
        End If

        Try
            If eMonitorURL <> "" Then
                StatuseMonitor(Now.ToString("HH:mm:ss") + " - Abfrage läuft...")
                GetEMonitorXMLAsync()
            End If

            If eDokuAutoFile <> "" Then
                ' The auto file is read and then deleted, so each file is processed once. The
                ' active Einsatz is forwarded to AAF clients only when it is active, clients are
                ' connected and AAFanALLE is set.
                If My.Computer.FileSystem.FileExists(eDokuAutoFile) Then
                    eDokuAutoZeit = Now
                    LogReadWrite(eDokuAutoFile)
                    My.Application.DoEvents()
                    If EinsatzAkt.Aktiv = 1 And sAAF.ClientCount > 0 And AAFanALLE > 0 Then
                        sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & vbCrLf, AAFServerKey))
                    End If
                    My.Computer.FileSystem.DeleteFile(eDokuAutoFile)
                    My.Application.DoEvents()
                End If
            End If

            If eDokuXMLDir <> "" Then
                LadeXMLdaten(eDokuXMLDir)
            End If

            ' A key longer than 20 characters counts as configured. The poll runs every 55 seconds
            ' while clients are connected and every 180 seconds otherwise, but never more often
            ' than this timer ticks.
            If FeuerSoftwareKey.Length > 20 Then
                If s.ClientCount > 0 Then
                    If Now.Subtract(FeuerSoftwareCheckTS).TotalSeconds > 55 Then GetFeuerSoftwareEinsatz()
                Else
                    If Now.Subtract(FeuerSoftwareCheckTS).TotalSeconds > 180 Then GetFeuerSoftwareEinsatz()
                End If
            End If

            ' The alarm poll runs every 45 seconds with connected clients and every 90 seconds
            ' without. It queries the main key first, then each group's own key along with its
            ' group ID.
            If GetDiveraAlarm > 0 Then
                locTmr = 90
                If s.ClientCount > 0 Then locTmr = 45
                If Now.Subtract(DiveraEinsatzCheckTS).TotalSeconds > locTmr Then
                    If DiveraAlarmKey.Length > 20 Then GetDiveraEinsatz(DiveraAlarmKey, "")
                    For Each GrpLi As EDokuGruppenListeClass In GruppenListe
                        If GrpLi.DiveraKeyAlarm.Length > 20 And GetDiveraAlarm > 0 Then
                            GetDiveraEinsatz(GrpLi.DiveraKeyAlarm, GrpLi.ID)
                        End If
                    Next
                End If
            End If

            ' The full data is fetched at most once an hour, for the main key and for each group
            ' key longer than 20 characters.
            If GetDiveraData > 0 Then
                If Now.Subtract(DiveraDataCheckTS).TotalSeconds > 3600 Then
                    If DiveraAlarmKey.Length > 20 Then GetDiveraAllData(DiveraAlarmKey)
                    For Each GrpLi As EDokuGruppenListeClass In GruppenListe
                        If GrpLi.DiveraKeyAlarm.Length > 20 And GetDiveraData > 0 Then
                            GetDiveraAllData(GrpLi.DiveraKeyAlarm)
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
        End Try
        ' An interval shortened below 4000 ms is set back to XMLIntervall. Stopping and starting
        ' the timer restarts the countdown with the new value.
        If TimerAutoFileCheck.Interval < 4000 Then
            TimerAutoFileCheck.Interval = XMLIntervall
            TimerAutoFileCheck.Stop()
            TimerAutoFileCheck.Start()
        End If
    End Sub

    ''' <summary>
    ''' Deletes an Einsatz everywhere it is held: its files, its EListe entry and its Paket row.
    ''' Clients then get a "-" record in place of the data.
    ''' </summary>
    Private Sub EinsatzLoeschen(locEID As String)
        Try
            ' The groups are read before any entry is cleared, so the delete notice can still
            ' reach the clients in those groups.
            Dim locGRP As String = EinsatzGruppen(locEID)
            Try
                ' Each file is deleted in its own Try, so a missing .eva file does not stop the
                ' log file from being deleted.
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CurrentDirectory + "\Einsätze\" + locEID + ".eva")
            Catch ex As Exception
            End Try
            Try
                My.Computer.FileSystem.DeleteFile(My.Computer.FileSystem.CurrentDirectory + "\Einsätze\" + locEID + LogExtension)
            Catch ex As Exception
            End Try
            ' The ID is appended to GeloeschteEinsaetze with "$" as a separator.
            GeloeschteEinsaetze = GeloeschteEinsaetze & locEID & "$"
            ' The loop does not stop at the first match, so every EListe entry with this EID is
            ' cleared and announced.
            For z As Integer = LBound(EListe) To UBound(EListe)
                If Not EListe(z) Is Nothing Then
                    If EListe(z).EID = locEID Then
                        EListe(z) = Nothing
                        Dim EInfo As String
                        Dim locPak As Integer = PaketNr(locEID)
                        ' Paket slots 0 to 330 of this Einsatz's package are cleared.
                        For y As Integer = 0 To 330
                            Paket(locPak, y) = Nothing
                        Next
                        ' The delete record keeps the normal layout, with "-" in place of "+" and
                        ' placeholder texts in place of the address fields.
                        EInfo = locEID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "03" & Delimiter & "-" & Delimiter _
                               & Delimiter2 _
                               & "KEIN EINSATZ" & Delimiter2 _
                               & "KEIN ORT" & Delimiter2 _
                               & Delimiter2 _
                               & Delimiter2 _
                               & vbCrLf
                        s.SendToAllClients(EInfo, locGRP, edServerKey, 0, 0, "xxx")

                        If Not IsNothing(MasterCl) Then
                            If MasterCl.IsConnected Then
                                MasterCl.SendData(Encrypt(EInfo, MasterServerKey))
                            End If
                        End If
                    End If
                End If
            Next
            UpdateListView()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The confirmation dialog shows the list text and subitem 4, and defaults to No. The EID comes
    ''' from subitem 6.
    ''' </summary>
    Private Sub mniLoeschen_Click(sender As Object, e As EventArgs) Handles mniLoeschen.Click
        Dim locEinsID As String = ""
        If lvwEListe.SelectedItems.Count = 1 Then
            If MessageBox.Show("Soll der Einsatz " & lvwEListe.SelectedItems(0).Text & " vom " & lvwEListe.SelectedItems(0).SubItems(4).Text & " endgültig gelöscht werden?", "Einsatz Löschen", MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
                Try
                    locEinsID = lvwEListe.SelectedItems(0).SubItems(6).Text
                    ' The row is removed from the view first. EinsatzLoeschen then rebuilds the
                    ' whole list through UpdateListView.
                    lvwEListe.Items.Remove(lvwEListe.SelectedItems(0))
                    EinsatzLoeschen(locEinsID)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    Private Sub mniEinsatzExport_Click(sender As Object, e As EventArgs) Handles mniEinsatzExport.Click
        If lvwEListe.SelectedItems.Count = 1 Then
            Dim locEinsID As String = ""
            Dim SaveFileDialog1 As New SaveFileDialog
            Try
                locEinsID = lvwEListe.SelectedItems(0).SubItems(6).Text
                SaveFileDialog1.FileName = locEinsID & "_export.eva"
                SaveFileDialog1.Filter = "EVA Dateien (*.eva)|*.eva"
                SaveFileDialog1.FilterIndex = 1
                SaveFileDialog1.RestoreDirectory = True
                SaveFileDialog1.OverwritePrompt = True
                If SaveFileDialog1.ShowDialog = DialogResult.OK Then
                    EinsatzExport(SaveFileDialog1.FileName, locEinsID)
                End If
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes each non-empty line of the Einsatz's Paket row in the system default encoding,
    ''' replacing any existing file. The inner Try lets the writer be closed even when reading the
    ''' package fails. A blank file name writes nothing.
    ''' </summary>
    Private Sub EinsatzExport(Dateiname As String, EinsID As String)
        If Dateiname.Trim <> "" Then
            Try
                Dim sw As New StreamWriter(Dateiname, False, System.Text.Encoding.Default)
                Try
                    Dim primPaket As Integer = PaketNr(EinsID)
                    For y As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Not Paket(primPaket, y) Is Nothing Then
                            If Paket(primPaket, y) <> "" Then sw.WriteLine(Paket(primPaket, y))
                        End If
                    Next
                Catch ex As Exception
                End Try
                sw.Close()
                sw.Dispose()
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
