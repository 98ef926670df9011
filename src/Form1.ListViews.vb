' Loads a semicolon-separated unit table into EMColl and keeps the form's list views and status
' labels in step with shared state: the incident array EListe, the client collection ClColl, the
' AAF server's client list and the TCgeraet device array. UpdateListView redraws the incident
' list. As it walks each incident, it also fires the automatic report, info and alarm messages,
' setting flags on the incident so each rule fires once. UpdateClientListView rebuilds the client
' list and counts authorised connections, describing each client's incident through
' EinsatzInfoByID. The 10-minute maintenance timer calls UpdateListView and, on a schedule kept in
' settings, fetches a licence update. The UI methods re-invoke themselves on the form's thread
' when called from another thread.
#Region "Imports"

Imports System.Threading
Imports System.Threading.Thread
Imports System.Xml.Serialization
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.Script.Serialization
Imports System.Net
Imports System.Net.Mail
Imports System.Net.Sockets

Imports EVA_Server.TCPsck

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Deklarationen"


#End Region

#Region "FMS"

    ''' <summary>
    ''' Replaces EMColl with one entry per usable line of the file. A missing file returns before
    ''' Clear, so the previous collection stays as it was.
    ''' </summary>
    Public Sub LoadFMS(ByVal filename As String)
        If My.Computer.FileSystem.FileExists(filename) = False Then Exit Sub

        Dim objReader As System.IO.StreamReader = Nothing
        Try
            objReader = New System.IO.StreamReader(filename, System.Text.Encoding.Default)
            ' Clear runs only after the reader has opened, so an open failure keeps the old
            ' entries. An error part-way through the read leaves EMColl holding only the lines
            ' parsed so far.
            EMColl.Clear()
            Do While Not objReader.EndOfStream
                Dim sWektor As String = objReader.ReadLine()

                'Kein ENOTF-Satz?
                If sWektor.Length > 8 And sWektor.Contains(";") = True Then
                    Dim EMFMS As New EMClass
                    Dim sWList() As String
                    sWList = Split(sWektor, ";")
                    ' At least four fields are needed. Field 0 is FMS, field 1 is Name2, field 2
                    ' seeds both NameELION and NameLEIS, and field 3 is Bemerkung.
                    If UBound(sWList) >= 3 Then
                        EMFMS.FMS = sWList(0)
                        EMFMS.NameELION = sWList(2)
                        EMFMS.NameLEIS = sWList(2)
                        EMFMS.Name2 = sWList(1)
                        EMFMS.Bemerkung = sWList(3)
                        ' Example: FMS "61234" with name "LF 1" gets NameLEIS "FW LF 1", and Name3
                        ' becomes Name2 with "FW " in front. Name3 is set only here.
                        If EMFMS.FMS.StartsWith("6") And EMFMS.NameELION.Contains("FW ") = False Then
                            EMFMS.NameLEIS = "FW " & EMFMS.NameELION
                            EMFMS.Name3 = "FW " & EMFMS.Name2
                        End If
                        ' Inserts "MKK " after the four-character prefix, so "DRK RTW 1" becomes
                        ' "DRK MKK RTW 1". This runs after the FW rule, so it overwrites NameLEIS
                        ' if both match.
                        If (sWList(2).StartsWith("DRK ") Or sWList(2).StartsWith("ASB ") Or sWList(2).StartsWith("DLR ") Or sWList(2).StartsWith("JUH ") Or sWList(2).StartsWith("MHD ")) And sWList(2).Contains("MKK ") = False Then
                            EMFMS.NameLEIS = sWList(2).Substring(0, 4) & "MKK " & sWList(2).Substring(4)
                        End If
                        ' "KBM MKK 2" becomes "FW MKK 2". As the last rule, it wins over the two
                        ' before it.
                        If (sWList(2).StartsWith("KBM MKK")) Then
                            EMFMS.NameLEIS = sWList(2).Replace("KBM MKK", "FW MKK")
                        End If

                        ' Fields 7 to 10 optionally hold ISSI1 to ISSI4. Only the trimmed text
                        ' before the first colon is kept, so " 1234567:extra" yields "1234567".
                        If UBound(sWList) > 6 Then
                            sWList(7) = sWList(7) & ":"
                            Dim sWList1() As String = Split(sWList(7), ":", -1)
                            EMFMS.ISSI1 = sWList1(0).Trim
                        End If
                        If UBound(sWList) > 7 Then
                            sWList(8) = sWList(8) & ":"
                            Dim sWList2() As String = Split(sWList(8), ":", -1)
                            EMFMS.ISSI2 = sWList2(0).Trim
                        End If
                        If UBound(sWList) > 8 Then
                            sWList(9) = sWList(9) & ":"
                            Dim sWList3() As String = Split(sWList(9), ":", -1)
                            EMFMS.ISSI3 = sWList3(0).Trim
                        End If
                        If UBound(sWList) > 9 Then
                            sWList(10) = sWList(10) & ":"
                            Dim sWList4() As String = Split(sWList(10), ":", -1)
                            EMFMS.ISSI4 = sWList4(0).Trim
                        End If

                        EMColl.Add(EMFMS)
                    End If
                End If

            Loop
            objReader.Close()

            ' FileFMSTime is updated only after the whole file was read without an exception.
            Dim myfile As New FileInfo(filename)
            FileFMSTime = myfile.LastWriteTime

        Catch ex As FileNotFoundException
            'NTA is ok
        Catch ex As Exception
            'Loggen
            ErrLogWrite("LoadFMS: " & ex.ToString())
            ' On any other error the failure is logged and FileFMSTime keeps its old value.
            If objReader IsNot Nothing Then objReader.Close()
        End Try
    End Sub

#End Region

#Region "ListViews"

    ''' <summary>
    ''' Rebuilds lvwEListe from EListe, computes each incident's MasterSlaveSync and sends the
    ''' automatic mails and alarms. When called off the UI thread, it re-runs itself through Invoke
    ''' and blocks the caller until done. It also clears UpdateListViewNeeded.
    ''' </summary>
    Public Sub UpdateListView()
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New UpdateListViewDelegate(AddressOf UpdateListView)
            Me.Invoke(d)
        Else
            UpdateListViewNeeded = False

            'Sort EListe
            Array.Sort(EListe)
            ' Sorts with the elements' own comparison, then reverses to descending order. Nothing
            ' entries sort first under the default comparer and so end up last, where the loop
            ' skips them.
            Array.Reverse(EListe)

            lvwEListe.BeginUpdate()
            ' Add ListView Items.
            lvwEListe.Items.Clear()
            Dim nI As Integer
            For nI = LBound(EListe) To UBound(EListe)
                If EListe(nI) IsNot Nothing Then
                    ' MasterSlaveSync ends up 1 in three cases: the incident is open and began
                    ' under 48 h ago, it is closed and began under 24 h ago, or it was updated
                    ' under 65 minutes ago. Otherwise it is 0, and the value is written back to
                    ' the incident.
                    Dim MasterSlaveSync As Integer = 0
                    Dim nStichwort As String = EListe(nI).StichwortText
                    ' Example: EinsatzNr "17" and StichwortText "Brand" give "Nr. 17: Brand".
                    If EListe(nI).EinsatzNr.Trim <> "" Then nStichwort = "Nr. " & EListe(nI).EinsatzNr.Trim & ": " & EListe(nI).StichwortText
                    Dim mLvwI As System.Windows.Forms.ListViewItem
                    mLvwI = New System.Windows.Forms.ListViewItem(nStichwort)
                    Dim nendezeit As String = ""
                    ' An end time earlier than the begin time marks the incident as still open.
                    If EListe(nI).ZeitEnde < EListe(nI).ZeitBeginn Then
                        nendezeit = "OFFEN"
                        mLvwI.BackColor = Drawing.Color.Yellow

                        'Altersprüfung für Markierung
                        If DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalHours < 48 Then MasterSlaveSync = 1 'OFFEN
                    Else
                        nendezeit = EListe(nI).ZeitEnde.ToString("dd.MM. HH:mm")
                        'Altersprüfung für Markierung
                        If DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalHours < 24 Then MasterSlaveSync = 1 'OK (updating)
                    End If

                    ' Any incident that began over 24 h ago turns light gray, which replaces the
                    ' yellow of open incidents.
                    If DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalHours > 24 Then mLvwI.BackColor = Drawing.Color.LightGray

                    If DateAndTime.Now.Subtract(EListe(nI).ZeitUpdate).TotalMinutes < 65 Then MasterSlaveSync = 1 'OK

                    EListe(nI).MasterSlaveSync = MasterSlaveSync

                    With mLvwI.SubItems
                        .Add(EListe(nI).Ort)
                        .Add(EListe(nI).Strasse & " " & EListe(nI).Hausnummer)
                        .Add(EListe(nI).Text)
                        .Add(EListe(nI).ZeitBeginn.ToString("dd.MM. HH:mm"))
                        .Add(nendezeit)
                        .Add(EListe(nI).EID)
                        .Add(EListe(nI).GruppePri & "/" & EListe(nI).GruppenRW & "/" & EListe(nI).GruppenRO)

                    End With

                    ' The row's Tag carries the EID, so a selected row can be traced back to its
                    ' incident.
                    mLvwI.Tag = EListe(nI).EID
                    lvwEListe.Items.Add(mLvwI)

                    'Auto mailnach Einsatzende
                    If EListe(nI).ZeitEnde >= StartTime Then
                        If EListe(nI).ZeitEnde.AddSeconds(MailWaitTime) < Now Then
                            If EListe(nI).ZeitEnde >= EListe(nI).ZeitBeginn Then
                                'Einsatzbericht senden
                                If EListe(nI).ZeitMailSent.Year = 2000 Then
                                    If DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalHours < 48 Then
                                        EListe(nI).ZeitMailSent = DateAndTime.Now
                                        If dictMailto.ContainsKey(EListe(nI).GruppePri) = True Then
                                            ' The default subject is derived from AppVendor. A
                                            ' non-empty MailBetreffBericht replaces it.
                                            Dim sBetreff As String = AppVendor.Replace("eLION", "e:LION") & " Einsatzbericht"
                                            If MailBetreffBericht <> "" Then
                                                sBetreff = MailBetreffBericht
                                            End If
                                            Dim nMailto As String = dictMailto.Item(EListe(nI).GruppePri)
                                            If nMailto <> "" Then
                                                SendeEinsatzMail(EListe(nI).EID, nMailto, sBetreff, MailOptionen.Alle)
                                            End If
                                        End If
                                    End If
                                Else
                                    'Update mailen, wenn Rest geändert oder Wartezeit seit letzter Meldung abgelaufen
                                    If DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalDays < 8 Then
                                        ' An update needs a change after the last mail and a last
                                        ' mail older than MailWaitTime, within 8 days of the
                                        ' begin. Example: mailed at 10:10, updated at 10:30,
                                        ' MailWaitTime 600, so it is sent on the next pass after
                                        ' 10:30.
                                        If EListe(nI).ZeitUpdate > EListe(nI).ZeitMailSent And EListe(nI).ZeitMailSent.AddSeconds(MailWaitTime) < Now Then
                                            EListe(nI).ZeitMailSent = DateAndTime.Now
                                            'Einsatzbericht senden
                                            If dictMailto.ContainsKey(EListe(nI).GruppePri) = True Then
                                                Dim sBetreff As String = "[UPDATE] " & AppVendor.Replace("eLION", "e:LION") & " Einsatzbericht"
                                                If MailBetreffBericht <> "" Then
                                                    ' Leading "$" characters are stripped and "$[UPDATE]
                                                    ' " is put in front. Both "$Bericht" and "Bericht"
                                                    ' become "$[UPDATE] Bericht".
                                                    Dim altsub As String = MailBetreffBericht.TrimStart("$")
                                                    sBetreff = "$[UPDATE] " & altsub
                                                End If
                                                Dim nMailto As String = dictMailto.Item(EListe(nI).GruppePri)
                                                If nMailto <> "" Then
                                                    SendeEinsatzMail(EListe(nI).EID, nMailto, sBetreff, MailOptionen.Alle)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If

                    'Auto mailnach neuem Einsatz
                    If EListe(nI).MailInfoSent = 0 AndAlso DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalSeconds < 1800 AndAlso (EListe(nI).StichwortText <> "" And EListe(nI).Ort <> "") Then
                        EListe(nI).MailInfoSent = 1
                        If dictMailtoInfo.ContainsKey(EListe(nI).GruppePri) = True Then
                            Dim sBetreff As String = AppVendor.Replace("eLION", "e:LION") & " Einsatzinfo"
                            If MailBetreffInfo <> "" Then
                                sBetreff = MailBetreffInfo
                            End If
                            Dim nMailto As String = dictMailtoInfo.Item(EListe(nI).GruppePri)
                            If nMailto <> "" Then
                                SendeEinsatzMail(EListe(nI).EID, nMailto, sBetreff, MailOptionen.Alle)
                            End If
                        End If
                    End If

                    'Auto Divera Alarm bei neuem Einsatz
                    If EListe(nI).DiveraAlarmSent = 0 AndAlso DateAndTime.Now.Subtract(EListe(nI).ZeitBeginn).TotalSeconds < 900 AndAlso (EListe(nI).StichwortText <> "" And EListe(nI).Ort <> "" And EListe(nI).Strasse <> "") Then
                        EListe(nI).DiveraAlarmSent = 1
                        If dictDiveraAlarm.ContainsKey(EListe(nI).GruppePri) = True Then
                            Dim nAlarm As String = dictDiveraAlarm.Item(EListe(nI).GruppePri)
                            If nAlarm <> "" And SendDiveraAlarm > 0 Then
                                SendeDiveraAlarm(EListe(nI).EID, nAlarm)
                            End If
                        End If
                    End If

                End If
            Next

            ' Resize columns.
            For Each ch As ColumnHeader In lvwEListe.Columns
                ' A width of -2 auto-sizes each column to the larger of its header and its
                ' contents.
                ch.Width = -2
            Next

            lvwEListe.EndUpdate()
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds lvwClients and the connection label, marshalling to the UI thread like
    ''' UpdateListView.
    ''' </summary>
    Public Sub UpdateClientListView()
        ' InvokeRequired required compares the thread ID of the
        ' calling thread to the thread ID of the creating thread.
        ' If these threads are different, it returns true.
        If Me.InvokeRequired Then
            Dim d As New UpdateClientListViewDelegate(AddressOf UpdateClientListView)
            Me.Invoke(d)
        Else

            ' ConnectedClients is a "#"-delimited list of counted CLIDs, for example "#A#B#". A
            ' client with several connections therefore counts only once.
            ConnectedClients = "#"
            lvwClients.BeginUpdate()
            ' Add ListView Items.
            lvwClients.Items.Clear()
            ConnectionCount = 0

            'MasterServer
            If Not (MasterServerAdr = "") AndAlso Not IsNothing(MasterCl) Then
                If Not MasterServerAdr.ToLower.Contains("licensing-portal.example") Then
                    If MasterCl.IsConnected = True Then ConnectionCount = 1
                End If
            End If

            For Each Cl As ClientClass In ClColl
                ' Entries without an IPPort are left out of the list and the count.
                If Cl.IPPort <> "" Then

                    Dim sChatname As String = Cl.CLID
                    If Cl.ChatName <> "" Then sChatname = Cl.ChatName

                    Dim clLvwI As System.Windows.Forms.ListViewItem
                    clLvwI = New System.Windows.Forms.ListViewItem(sChatname & "[" & Cl.Username & "]")

                    Dim sEinsatz As String = Cl.EID
                    ' A client without an EID shows "Kein Einsatz" in gray. Otherwise it shows the
                    ' incident text in green, or the bare EID if EListe has no such incident.
                    If sEinsatz = "" Then sEinsatz = "Kein Einsatz" Else sEinsatz = EinsatzInfoByID(Cl.EID)
                    If sEinsatz = "Kein Einsatz" Then
                        clLvwI.BackColor = Drawing.Color.LightGray
                    Else
                        clLvwI.BackColor = Drawing.Color.LightGreen
                    End If

                    ' AuthLevel 0 overrides the colour and text, and such a client is not counted.
                    If Cl.AuthLevel = 0 Then
                        clLvwI.BackColor = Drawing.Color.OrangeRed
                        sEinsatz = "NICHT AUTHORISIERT"
                    End If
                    If Cl.AuthLevel > 0 And Not ConnectedClients.Contains("#" & Cl.CLID & "#") Then
                        ConnectionCount += 1
                        ConnectedClients &= Cl.CLID & "#"
                    End If

                    With clLvwI.SubItems
                        .Add(sEinsatz)
                        .Add(Cl.TimeConnect.ToString("dd.MM.yy HH:mm:ss"))
                        .Add(Cl.TimeUpdate.ToString("dd.MM.yy HH:mm:ss"))
                        .Add(Cl.IPPort & ":" & Cl.AuthLevel.ToString)
                    End With

                    clLvwI.Tag = Cl.IPPort
                    ' Inserting at index 0 shows ClColl in reverse order. The AAF entries below
                    ' are appended after these rows.
                    lvwClients.Items.Insert(0, clLvwI)
                End If
            Next

            '******************
            'AlarmAppFirst Anzeige

            Dim aafColl As ArrayList = sAAF.ListClients

            For Each Cl As TCPsck.NetServer.ListClientsEntry In aafColl
                Dim clLvwI As System.Windows.Forms.ListViewItem
                ' AAF rows show the first six characters of the ID. The update-time column stays
                ' blank for them.
                clLvwI = New System.Windows.Forms.ListViewItem(Strings.Left(Cl.ID, 6))

                With clLvwI.SubItems
                    .Add("AAF:" & Cl.Username & "/" & Cl.RegX)
                    .Add(Cl.TimeStampConnect.ToString("dd.MM.yy HH:mm:ss"))
                    .Add(" ")
                    .Add(Cl.IPAddress & ":" & Cl.Port)
                End With

                clLvwI.Tag = Cl.ID
                lvwClients.Items.Add(clLvwI)

            Next
            '****************************

            ' Resize columns.
            For Each ch As ColumnHeader In lvwClients.Columns
                ch.Width = -2
            Next

            lvwClients.EndUpdate()

            'Update label
            Dim MaxC As String = ""
            ' The limit is shown only below 90. Example: "3/10", whereas a limit of 90 or more
            ' shows just "3".
            If Lic.MaxConnections < 90 Then MaxC = "/" & Lic.MaxConnections.ToString
            lblConnectionCount.Text = ConnectionCount.ToString & MaxC

        End If
    End Sub

    ''' <summary>
    ''' Returns the EID itself when no incident matches. Example of a match: "Nr. 5: Brand,
    ''' Hauptstr. 3".
    ''' </summary>
    Public Function EinsatzInfoByID(ByVal EID$) As String
        EinsatzInfoByID = EID
        Dim nI As Integer
        For nI = LBound(EListe) To UBound(EListe)
            If EListe(nI) IsNot Nothing Then
                If EListe(nI).EID = EID Then
                    Dim nStichwort As String = EListe(nI).StichwortText
                    If EListe(nI).EinsatzNr.Trim <> "" Then nStichwort = "Nr. " & EListe(nI).EinsatzNr.Trim & ": " & EListe(nI).StichwortText
                    ' With an empty Strasse and Hausnummer the trimmed text is empty, so no ", "
                    ' suffix is appended.
                    Dim nOrt As String = Trim(EListe(nI).Strasse & " " & EListe(nI).Hausnummer)
                    If nOrt.Length > 1 Then nOrt = ", " & nOrt
                    EinsatzInfoByID = nStichwort & nOrt
                    Exit Function
                End If
            End If
        Next
    End Function

    ''' <summary>
    ''' Refreshes the incident list, which also drives the mail rules, then checks the client
    ''' connections on SSLs if that object exists.
    ''' </summary>
    Private Sub TimerMaintenance10min_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerMaintenance10min.Tick
        UpdateListView()
        If SSLs IsNot Nothing Then SSLs.CheckAllClients()

        'Lizenz Check
        If LizenzKey.Length > 12 Then
            If DateAndTime.Now.Subtract(My.Settings.LizenzLetzterUpdateCheck).TotalDays > 1 Then 'Nur 1 updatecheck alle Tage max.
                If Lic.Expiration.Subtract(Now).TotalDays < 30 Then 'Nur, wenn am Ende ist
                    CheckLizenzUpdate()
                    Exit Sub
                End If
            End If
        End If

        ' Otherwise the check runs every 5 days, so expiry 100 days away gives one check per 5
        ' days.
        If LizenzKey.Length > 12 Then
            If DateAndTime.Now.Subtract(My.Settings.LizenzLetzterUpdateCheck).TotalDays > 5 Then CheckLizenzUpdate() 'Update alle 5 Tage
        End If

    End Sub

    ''' <summary>
    ''' Downloads a licence text named after the licence holder and applies it through
    ''' UpdateLicense. Example: Lic.Name "Feuerwehr Süd/Ost" with a key starting "ABCDEFGHIJ"
    ''' requests "SuedOstABCDEFGHIJ.txt".
    ''' </summary>
    Private Sub CheckLizenzUpdate()
        Try
            Dim sText As String = Lic.Name.Replace("Feuerwehr", "")
            Dim response As String = ""

            ' The check time is stored before the download. A 404 leaves it at now, so the next
            ' attempt waits for the timer's schedule.
            My.Settings.LizenzLetzterUpdateCheck = Now

            sText = sText.Replace(" ", "")
            sText = sText.Replace("/", "")
            sText = sText.Replace("ä", "ae")
            sText = sText.Replace("ö", "oe")
            sText = sText.Replace("ü", "ue")
            sText = sText.Replace("ß", "ss")
            sText = sText.Replace("Ä", "AE")
            sText = sText.Replace("Ö", "OE")
            sText = sText.Replace("Ü", "UE")

            sText &= Strings.Left(LizenzKey, 10)

            ServicePointManager.FindServicePoint(New Uri("https://license.licensing-portal.example/" & sText & ".txt")).Expect100Continue = False
            ' This sets the protocols for the whole process, not just this request.
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 Or SecurityProtocolType.Tls11

            Dim CGWebClient As New CGWebClient
            CGWebClient.Timeout = 5000
            CGWebClient.Proxy = HTTPProxy
            response = CGWebClient.DownloadString("https://license.licensing-portal.example/" & sText & ".txt")
            CGWebClient.Dispose()
            ' Responses of five characters or fewer are ignored, but the error label is still
            ' cleared.
            If response.Length > 5 Then UpdateLicense(response)

            lblFehler.Visible = False
        Catch ex As Exception
            If Not ex.ToString.Contains("(404)") Then
                lblFehler.Text = "Fehler: Lizenzserver nicht erreichbar!"
                lblFehler.Visible = True
                'Loggen
                ErrLogWrite("LizenzUpdate:" & ex.ToString())
                'In Settings abspeichern
                My.Settings.LizenzLetzterUpdateCheck = DateAndTime.Now.AddDays(-7)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Builds the TETRA status line from TCgeraet, marshalling to the UI thread first. Without a
    ''' server address and a port above 1, both labels stay as they were.
    ''' </summary>
    Public Sub UpdateTCstatus()
        If Me.InvokeRequired Then
            Dim d As New UpdateTCstatusDelegate(AddressOf UpdateTCstatus)
            Me.Invoke(d)
        Else
            If TCServerAdr <> "" And TCServerPort > 1 Then
                lblFMSServer.Text = "TETRAcontr:"
                lblFMSServer.Visible = True
                lblStatus1.Text = ""
                lblStatus1.Visible = True

                Dim x As Integer
                For x = LBound(TCgeraet) To UBound(TCgeraet)
                    If Not IsNothing(TCgeraet(x)) Then
                        ' Only devices with Idx above 0 appear. Example: Idx 1, "GSSI A", Mode 1
                        ' with LIP gives "1:[GSSI A] D L  ".
                        If TCgeraet(x).Idx > 0 Then
                            lblStatus1.Text &= TCgeraet(x).Idx.ToString & ":[" & TCgeraet(x).GSSIname & "] "
                            If TCgeraet(x).Mode = 0 Then lblStatus1.Text &= "T" 'Conventional TAC
                            If TCgeraet(x).Mode = 1 Then lblStatus1.Text &= "D" 'DMO
                            If TCgeraet(x).LIP > 0 Then lblStatus1.Text &= " L" 'LIP
                            If TCgeraet(x).RC > 0 Then lblStatus1.Text &= " R" 'Radio Check
                            If TCgeraet(x).CallOut > 0 Then lblStatus1.Text &= " C" 'CallOut
                            If TCgeraet(x).HomeDisplay > 0 Then lblStatus1.Text &= " H" 'HomeDisplay/GSSI

                            lblStatus1.Text &= "  "
                        End If
                    End If
                Next
            End If
        End If
    End Sub

#End Region

End Class
