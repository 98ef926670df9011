Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Each line arrives decrypted and split on Delimiter. Field 0 is the deployment ID, field 2 is
    ''' the sender's client ID and field 3 is the message type. A blank line, a line without
    ''' Delimiter, or a type of 0 or non-numeric text does nothing, because everything below sits
    ''' inside the aTyp &gt; 0 branch.
    ''' </summary>
    Private Sub PreProcData(ByVal lData As String, ByVal ClID As String)
        Dim EinsatzID As String = ""
        Dim eUsername As String = ""

        Dim aData() As String
        Dim aTyp As Integer = 0


        If lData.Trim() = "" Then Exit Sub
        If lData.Contains(Delimiter) = False Then Exit Sub
        aData = Split(lData, Delimiter)
        EinsatzID = aData(0)
        If UBound(aData) > 2 Then aTyp = Val(aData(3))
        If aTyp > 0 Then
            Dim lUser As EDokuUserClass
            If ClID <> "" Then
                eUsername = GetClientUsername(ClID)
                ' The user is looked up only when a client ID is given. Messages from the master
                ' server carry no ClID and skip the client-list and authorization checks.
                lUser = GetUser(eUsername, True)
                'Wenn Benutzer kein Client-User ist, Suffix des Empfänger entfernen
                If UBound(aData) > 3 Then
                    ' A type-3 user sending a type of 10 or more is listed without field 2. Every
                    ' other case lists field 2 as the client name and field 0 as the current
                    ' deployment.
                    If lUser.Typ <> 3 Or aTyp < 10 Then
                        ClListeUpdate(ClID, aData(2), aData(0), "")
                    Else
                        ClListeUpdate(ClID, "", aData(0), "")
                    End If
                    UpdateClientListView()
                End If
                ' Type 4 is always let through so an unauthorized client can still log in. Any
                ' other type from an unauthorized client is dropped, and only type 99 gets an
                ' UNAUTHORIZED-PLSAUTH reply.
                If CInt(Val(aData(3))) <> 4 And ClIsAuthorized(ClID) < 1 Then
                    If aTyp = 99 Then
                        s.SendToClient_byIPPort(ClID, "UNAUTHORIZED" + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "UNAUTHORIZED-PLSAUTH" + vbCrLf, False)
                        Exit Sub
                    Else
                        Exit Sub
                    End If
                End If
            End If
            ' When ClID is empty, eUsername is still empty here, so the next line replaces the
            ' result with a type-3 user that has no group.
            lUser = GetUser(eUsername, True)
            'Daten vom MasterServer (ohne Client): alle Rechte wie ein Server-Benutzer (Typ 3) ohne Gruppe
            If ClID = "" Then lUser = New EDokuUserClass("", "", 3, "")

            Dim EinsatzGrp As String
            Dim Gruppenlevel As Integer
            Dim CheckTimeStamp As Boolean
            Dim pRet As Integer

            ' A deployment ID longer than five characters that appears in GeloeschteEinsaetze as
            ' "$id$" is not processed. The line is echoed back to the sender, except to type-3
            ' users, so the client learns of the deletion.
            If (EinsatzID.Length > 5) AndAlso GeloeschteEinsaetze.Contains("$" & EinsatzID & "$") Then
                If lData.EndsWith(vbCrLf) = False Then lData = lData + vbCrLf
                If lUser.Typ <> 3 Then s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey), False)
            Else
                EinsatzGrp = EinsatzGruppen(EinsatzID)
                ' The level decides access. Below 1 only types 4 and 5 pass. Below 2, which is
                ' read-only, only types 1, 2, 4 and 5 pass. For example, level 1 with type 3 gets
                ' NOWRITE.
                Gruppenlevel = lUser(EinsatzGrp)
                If Not (Gruppenlevel >= 1 Or aTyp = 4 Or aTyp = 5) Then
                    If aTyp <> 0 Then
                        s.SendToClient_byIPPort(ClID, Encrypt(EinsatzID + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "NOACCESS", edServerKey) + vbCrLf, False)
                    End If
                    If AccessLogLevel > 1 Then
                        If UBound(aData) > 1 Then
                            ' The log entry needs field 2, so it is skipped when the line has
                            ' fewer than three fields.
                            AccessLogWrite(aTyp.ToString, "NO ACCESS: " + EinsatzID, eUsername, aData(2), ClID)
                        End If
                    End If
                ElseIf Not (Gruppenlevel >= 2 Or aTyp = 1 Or aTyp = 2 Or aTyp = 4 Or aTyp = 5) Then
                    If aTyp <> 0 Then
                        s.SendToClient_byIPPort(ClID, Encrypt(EinsatzID + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "NOWRITE", edServerKey) + vbCrLf, False)
                    End If
                    If AccessLogLevel > 2 Then
                        If UBound(aData) > 1 Then
                            AccessLogWrite(aTyp.ToString, "NO WRITE ACCESS: " + EinsatzID, eUsername, aData(2), ClID)
                        End If
                    End If
                ElseIf aTyp = 8 And Gruppenlevel > 0 AndAlso UBound(aData) >= 5 Then 'Einsatzinformation an Email senden
                    Dim Absender As String = AppVendor.Replace("dravaZa", "ixdeVex") + " Einsatzinfo"
                    Dim Empfänger As String = aData(5).Trim
                    If UBound(aData) > 5 Then
                        Absender = aData(6).Trim
                    End If
                    ' A recipient without "@" is ignored silently.
                    If Empfänger.Contains("@") Then
                        Dim MailOpts As MailOptionen = MailOptionen.Alle
                        If CInt(Val(aData(4))) > 0 Then
                            MailOpts = CInt(Val(aData(4)))
                        End If
                        SendeEinsatzMail(EinsatzID, Empfänger, Absender, MailOpts)
                    End If
                Else
                    '0: Senden Einsatz an Clients
                    CheckTimeStamp = False
                    ' Only type-3 users, and the master-server path that creates one, get
                    ' timestamp checking in ProcData.
                    If lUser.Typ = 3 Then CheckTimeStamp = True
                    ' ProcData's return code chooses the reaction: -1 means already known, -2
                    ' means deleted, 4 is a login, 1 is a request and 90 is a chat name. Ranges 10
                    ' to 90 and 101 to 899 are broadcast.
                    pRet = ProcData(lData, False, lUser.GruppePri, "", "", CheckTimeStamp, "")
                    If pRet = -1 And ClID <> "" Then '0: Einsatz vorhanden
                        If DebugMode Then
                            DebugLogWrite("Dupl:" + lData)
                        End If
                        If lData.EndsWith(vbCrLf) = False Then lData = lData + vbCrLf
                        ' A duplicate from a client is echoed back so that client keeps the
                        ' server's copy. From the master server it gets no reply.
                        If lUser.Typ <> 3 Then s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey), False)
                    ElseIf pRet = -1 And ClID = "" Then 'Keine Rückmeldung, wenn Einsatz schon vorhanden
                    ElseIf pRet = (-2) Then 'Einsatz wurde gelöscht
                        ' A deletion is applied locally, echoed to the sender and passed on to the
                        ' master server when connected.
                        EinsatzLoeschen(EinsatzID)
                        If lData.EndsWith(vbCrLf) = False Then lData = lData + vbCrLf
                        If lUser.Typ <> 3 Then s.SendToClient_byIPPort(ClID, Encrypt(lData, edServerKey), False)
                        If IsNothing(MasterCl) = False Then
                            If MasterCl.IsConnected = True Then
                                MasterCl.SendData(Encrypt(lData, MasterServerKey))
                            End If
                        End If
                    Else
                        ' Codes 10 to 20 and 111 re-read the deployment's groups, since ProcData
                        ' may have changed them before the broadcast.
                        If (pRet > 9 And pRet < 21) Or pRet = 111 Then EinsatzGrp = EinsatzGruppen(EinsatzID)
                        ' 90 falls outside the logged range, so chat-name changes are broadcast
                        ' but not logged. Codes 91 to 100 are neither logged nor broadcast.
                        If (pRet > 9 And pRet < 90) Or (pRet > 100 And pRet < 900) Then LogWrite(lData, "")
                        If lData.EndsWith(vbCrLf) = False Then lData = lData + vbCrLf
                        If (pRet > 9 And pRet < 91) Or (pRet > 100 And pRet < 900) Then
                            If pRet = 90 Then
                                ' Code 90 passes the sender's ClID as the last argument, where
                                ' every other code passes "xxx".
                                s.SendToAllClients(lData, EinsatzGrp, edServerKey, pRet, 0, ClID)
                            Else
                                s.SendToAllClients(lData, EinsatzGrp, edServerKey, pRet, 0, "xxx")
                            End If
                            If IsNothing(MasterCl) = False Then
                                If MasterCl.IsConnected = True Then
                                    MasterCl.SendData(Encrypt(lData, MasterServerKey))
                                End If
                            End If
                            ' Code 51 lines are also forwarded to Telegram and FeuerSoftware
                            ' through ProcMeldung.
                            If pRet = 51 Then
                                ProcMeldung(lData)
                            End If
                        End If
                        If pRet = 1 And ClID <> "" Then
                            'Einsatz(updates) an anfordernde Clients senden
                            Dim EinsatzID2 As String = ""
                            If lData.Contains(Delimiter) Then
                                Dim aData2 = Split(lData, Delimiter)
                                ' Field 5 of a request names the deployment. With Delimiter2 it is
                                ' "id" plus chat name: the line is broadcast and the client's chat
                                ' name updated. Without Delimiter2 the whole field is the ID.
                                If UBound(aData2) >= 5 Then
                                    EinsatzID2 = aData2(5).Trim()
                                End If
                                If EinsatzID2.Contains(Delimiter2) Then
                                    'temporärer Einsatzdokumentationsstring
                                    Dim aData3() As String = Split(EinsatzID2, Delimiter2)
                                    EinsatzID2 = aData3(0)
                                    s.SendToAllClients(lData, EinsatzGrp, edServerKey, pRet, 0, "xxx")
                                    If ClListeUpdateChatName(ClID, aData(2), aData3(1)) = True Then
                                        UpdateClientListView()
                                    End If
                                End If
                            End If

                            ' The requested deployment is then sent to this client alone.
                            If EinsatzID2 <> "" Then
                                SendeEinsatzToClient(ClID, EinsatzID2)
                            End If

                            If AccessLogLevel > 2 Then
                                AccessLogWrite("1", EinsatzID2, eUsername, aData(2), ClID)
                            End If
                        End If
                        If pRet = 90 And ClID <> "" Then
                            'Client Chatname setzen
                            If lData.Contains(Delimiter) Then
                                Dim vData() As String = Split(lData, Delimiter)
                                Dim eData As String = ""
                                ' For code 90 the chat name is the part of field 5 before
                                ' Delimiter2. A field without Delimiter2 changes nothing.
                                If UBound(vData) >= 5 Then eData = vData(5).Trim()
                                If eData.Contains(Delimiter2) Then
                                    'temporärer Einsatzdokumentationsstring  
                                    Dim aData2() As String = Split(eData, Delimiter2)
                                    If ClListeUpdateChatName(ClID, aData(2), aData2(0)) = True Then
                                        UpdateClientListView()
                                    End If
                                End If
                            End If
                        End If
                        If pRet = 4 And ClID <> "" Then
                            'Login --> Client in Liste neu o. eintragen
                            If (UBound(aData) > 4) AndAlso CheckPassword(aData(5)) > 0 AndAlso (ConnectionCount < Lic.MaxConnections Or ConnectedClients.Contains("#" & aData(2) & "#")) Then
                                s.AuthorizeClient(ClID, SplitUserPassword(aData(5)))
                                ClSetAuthorized(ClID, CheckPassword(aData(5)), SplitUserPassword(aData(5)), aData(1))
                                Dim lUser2 As EDokuUserClass = GetUser(SplitUserPassword(aData(5)), True)
                                SendeGruppenToClient(ClID, lUser2.GruppePri)
                                ' MAIL1 is sent only when server, port and sender for SMTP are all
                                ' configured.
                                If SMTPServer <> "" AndAlso SMTPPort > 1 AndAlso SMTPFrom <> "" Then
                                    s.SendToClient_byIPPort(ClID, Encrypt("MAIL1" + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "MAIL1", edServerKey) + vbCrLf, False)  'SMTP-Infos als gültig kennzeichnen
                                End If
                                ' The client's maximum age in hours comes from field 5. Values
                                ' below 2 fall back to MaxAlterPaket. Open deployments get four
                                ' times that, capped at 144: 24 gives 96, and 48 gives 144, not
                                ' 192.
                                Dim TMaxAlter As Integer = Val(GetElem(aData(5), 3, Delimiter2))
                                If TMaxAlter < 2 Then
                                    TMaxAlter = MaxAlterPaket
                                End If
                                Dim TMaxAlterOffen As Integer = TMaxAlter * 4
                                If TMaxAlterOffen > 144 Then
                                    TMaxAlterOffen = 144
                                End If
                                ClListeUpdateMaxAlter(ClID, TMaxAlter)
                                For eI As Integer = LBound(EListe) To UBound(EListe)
                                    If EListe(eI) IsNot Nothing Then
                                        Dim Level As Integer
                                        ' A deployment is sent when it began within TMaxAlter
                                        ' hours. It is also sent when it is still open, meaning
                                        ' ZeitEnde is earlier than ZeitBeginn, and began within
                                        ' TMaxAlterOffen hours.
                                        If DateTime.Now.Subtract(EListe(eI).ZeitBeginn).TotalHours < TMaxAlter Or (DateTime.Compare(EListe(eI).ZeitEnde, EListe(eI).ZeitBeginn) < 0 And DateTime.Now.Subtract(EListe(eI).ZeitBeginn).TotalHours < TMaxAlterOffen) Then
                                            Level = lUser2(EListe(eI).GruppePri, "$" + EListe(eI).GruppenRW, "$" + EListe(eI).GruppenRO)
                                            ' A deployment without a primary group is readable and
                                            ' writable by everyone, at level 2.
                                            If EListe(eI).GruppePri = "" Then Level = 2
                                            If Level > 0 Then
                                                s.SendToClient_byIPPort(ClID, Encrypt(EListe(eI).EID + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "03" + Delimiter + "+" + Delimiter + EListe(eI).EinsatzNr + Delimiter2 + EListe(eI).StichwortText + Delimiter2 + EListe(eI).Ort + Delimiter2 + EListe(eI).Strasse + Delimiter2 + EListe(eI).Hausnummer + Delimiter2 + EListe(eI).Text + Delimiter2 + EListe(eI).ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") + Delimiter2 + EListe(eI).ZeitEnde.ToString("dd.MM.yy HH:mm:ss") + Delimiter2 + EListe(eI).GruppePri + Delimiter + Level.ToString, edServerKey) + vbCrLf, True)
                                                ' The UI is pumped and the loop pauses briefly
                                                ' between deployments, since many summaries can be
                                                ' sent in one login.
                                                My.Application.DoEvents()
                                                Sleep(1)
                                                If lUser2.Typ = 3 Then
                                                    'Einsatzdepesche anfordern, wenn nicht vorhanden
                                                    If EListe(eI).MasterSlaveSync > 0 Then
                                                        SendeEinsatzToClient(ClID, EListe(eI).EID)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                                ClListeUpdate(ClID, aData(2), "Kein Einsatz", lUser2.Username)
                                UpdateClientListView()
                                If AccessLogLevel > 1 Then
                                    AccessLogWrite("4", "Login SUCCESS", lUser2.Username, aData(2), ClID)
                                End If
                            Else
                                ' At the connection limit the reply is MAXCONN even when the
                                ' password was wrong. Otherwise the failure is logged and the
                                ' reply is UNAUTHORIZED. In both cases the client is kicked after
                                ' a short pause.
                                If ConnectionCount >= Lic.MaxConnections Then
                                    s.SendToClient_byIPPort(ClID, Encrypt("MAXCONN" + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "MAXCONN", edServerKey) + vbCrLf, False)
                                Else
                                    If AccessLogLevel > 0 AndAlso UBound(aData) > 4 Then
                                        AccessLogWrite("4", "Login FAIL", SplitUserPassword(aData(5)), aData(2), ClID)
                                    End If
                                    s.SendToClient_byIPPort(ClID, Encrypt("UNAUTHORIZED" + Delimiter + DateTime.Now.ToString("dd.MM.yy HH:mm:ss") + Delimiter + EigeneID + Delimiter + "04" + Delimiter + "-" + Delimiter + "UNAUTHORIZED", edServerKey) + vbCrLf, False)
                                End If
                                Sleep(2)
                                s.KickClientIPPort(ClID)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    Sub ProcMeldung(ByVal T As String)
        Try
            ' Inside this method s is the split line, not the server. Field 1 is the time in de-DE
            ' format. Field 5 holds, split on Delimiter2, the type at 0, the unit at 2, the
            ' recipient at 3 and the text at 4. Short fields or a bad date end in the Catch, which
            ' logs the raw line.
            Dim s() As String = T.Split(Delimiter)
            Dim mDat() As String = s(5).Split(Delimiter2)
            Dim eID As String = s(0)
            If eID = "" Then Exit Sub
            Dim lMeldung As New eMonitorMeldungClass
            lMeldung.Meldung = mDat(4)
            lMeldung.Einsatzmittel = mDat(2)
            lMeldung.Empfaenger = mDat(3)
            lMeldung.Typ = mDat(0)
            lMeldung.ZeitDT = DateTime.Parse(s(1), New Globalization.CultureInfo("de-DE"))

            Dim EinsatzGrp As String = EinsatzGruppen(eID)

            ' Only index 1 of TGRbotID and WSSCl is used.
            Dim i As Integer = 1
            ' Telegram is used only when the bot ID is longer than 10 characters and the chat ID
            ' longer than 4. Messages 90 minutes old or more are not forwarded.
            If (TGRbotID(i).Length > 10) And (TGRchatID(i).Length > 4) Then
                If DateTime.Now.Subtract(lMeldung.ZeitDT).TotalMinutes < 90 Then
                    SendTelegramText(lMeldung.ZeitDT.ToString("HH:mm:ss") & " " & lMeldung.Einsatzmittel & "=>" & lMeldung.Empfaenger & " " & lMeldung.Meldung, TGRbotID(i), TGRchatID(i))
                End If
            End If

            ' A FeuerSoftware key of 50 characters or fewer counts as not configured.
            If WSSCl(i).FeuerSoftwareKey.Length > 50 Then
                If DateTime.Now.Subtract(lMeldung.ZeitDT).TotalMinutes < 90 Then
                    SendeEinsatzMeldungToFeuerSoftware(eID, lMeldung, lMeldung.Typ, WSSCl(i).FeuerSoftwareKey)
                End If
            End If

        Catch ex As Exception
            ErrLogWrite("ProcMeldung:" & ex.ToString() & "/=" & T)
        End Try
    End Sub

    ''' <summary>
    ''' The first EListe entry with this ID gives "$" + primary group + "$" + RW groups. For
    ''' example, "A" and "B$C" give "$A$B$C". It returns "" for an empty or unknown ID, or when the
    ''' primary group is empty and RW holds nothing but "$".
    ''' </summary>
    Public Function EinsatzGruppenRW(ByVal lEID As String) As String
        If lEID = "" Then
            EinsatzGruppenRW = ""
            Exit Function
        End If
        For eI As Integer = LBound(EListe) To UBound(EListe)
            If Not EListe(eI) Is Nothing Then
                If EListe(eI).EID = lEID Then
                    If EListe(eI).GruppePri = "" And EListe(eI).GruppenRW.Replace("$", "") = "" Then Return ""
                    Return "$" + EListe(eI).GruppePri + "$" + EListe(eI).GruppenRW
                End If
            End If
        Next
        Return ""
    End Function


    ''' <summary>
    ''' The result has the same empty cases as EinsatzGruppenRW. Otherwise it joins the primary
    ''' group, "$"+RW and "$"+RO with Delimiter, giving the three-part group string that PreProcData
    ''' passes to the user check and SendToAllClients.
    ''' </summary>
    Public Function EinsatzGruppen(ByVal lEID As String) As String
        If lEID = "" Then
            EinsatzGruppen = ""
            Exit Function
        End If
        For eI As Integer = LBound(EListe) To UBound(EListe)
            If Not EListe(eI) Is Nothing Then
                If EListe(eI).EID = lEID Then
                    If EListe(eI).GruppePri = "" And EListe(eI).GruppenRW.Replace("$", "") = "" Then Return ""
                    Return EListe(eI).GruppePri + Delimiter + "$" + EListe(eI).GruppenRW + Delimiter + "$" + EListe(eI).GruppenRO
                End If
            End If
        Next
        Return ""
    End Function


    Private Sub sclc() Handles s.ClientListChange
        Dim cList As ArrayList = s.ListClients
        For Each ls As TCPsck.NetServer.ListClientsEntry In cList
        Next
    End Sub

    ''' <summary>
    ''' Unterminated rest of each client's data, by "ip:port". The server raises its events on
    ''' this form's thread.
    ''' </summary>
    Private RecDataOffenClients As New Dictionary(Of String, String)

    Private Sub scon(ByVal IPPort As String) Handles s.ClientConnected
        ' A new connection is listed with an empty name and deployment until it logs in.
        ClListeUpdate(IPPort, "", "")
        UpdateClientListView()
        If AccessLogLevel > 0 Then AccessLogWrite("0", "CONNECT", "", "", IPPort)
    End Sub

    Private Sub sdis(ByVal IPPort As String) Handles s.ClientDisconnected
        ' The buffered partial line is dropped, so a later client on the same ip:port starts
        ' clean.
        RecDataOffenClients.Remove(IPPort)
        ' Only a client already in the list is marked "-".
        If ClListeIndex(IPPort) > -1 Then ClListeUpdate(IPPort, "", "-")
        UpdateClientListView()
        If AccessLogLevel > 0 Then AccessLogWrite("0", "DISCONNECT", "", "", IPPort)
    End Sub

    Private Sub sdata(ByVal Data As String) Handles s.ClientDataReceived
        Dim IPPort As String = ""
        For Each l As String In ClientLines(Data, RecDataOffenClients, IPPort)
            ' Each complete line is decrypted on its own with edServerKey before parsing.
            PreProcData(Decrypt(l, edServerKey), IPPort)
        Next
    End Sub

    ''' <summary>
    ''' The complete non-empty lines of a received chunk "ip:port>data"; the unterminated rest
    ''' waits in Offen for that client's next chunk.
    ''' </summary>
    Private Function ClientLines(ByVal Data As String, ByVal Offen As Dictionary(Of String, String), ByRef IPPort As String) As List(Of String)
        ' The prefix is everything before the first ">", so a ">" in the payload stays in the
        ' data.
        IPPort = Data.Substring(0, InStr(Data, ">") - 1)
        Dim Rest As String = ""
        ' On a miss TryGetValue sets Rest to Nothing, which concatenates as an empty string.
        Offen.TryGetValue(IPPort, Rest)
        ' The last element is always the part after the final vbCrLf, and it is empty when the
        ' chunk ends with one. For example, a rest of "ab" plus "c" & vbCrLf & "de" returns "abc"
        ' and keeps "de".
        Dim Lines() As String = Split(Rest & Data.Substring(InStr(Data, ">")), vbCrLf)
        Offen(IPPort) = Lines(UBound(Lines))
        ' A rest longer than 3200 characters without a line end is thrown away, so one client
        ' cannot grow the buffer without limit.
        If Offen(IPPort).Length > 2 * 1600 Then Offen(IPPort) = ""
        ClientLines = New List(Of String)
        For i As Integer = 0 To UBound(Lines) - 1
            ' Empty lines from doubled line ends are skipped.
            If Lines(i) <> "" Then ClientLines.Add(Lines(i))
        Next
    End Function

    Private Sub slis(ByVal Port As Integer) Handles s.Listening
    End Sub

    Private Sub sclo() Handles s.Closed
        ' Once the server closes, no client's partial line can be completed, so every buffer is
        ' cleared.
        RecDataOffenClients.Clear()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Settings and vehicle status are saved before any branch, so they are written even when
        ' closing is then cancelled.
        SettingsSave()
        SaveFzgStatus()
        ' In demo mode or a Windows shutdown the program ends without asking. End stops the
        ' process at once, so no later code runs.
        If DemoMode > 0 Or SystemShutdown = True Then
            Try
                s.Close()
            Catch ex As Exception
            End Try
            My.Application.DoEvents()
            End
        End If
        ' Without an exit password the user must confirm with OK. Cancel is the default button,
        ' and choosing it keeps the form open.
        If EndPW = "" Then
            If MessageBox.Show(AppName + " ist für die Einsatzdokumentation unbedingt notwendig. Wollen Sie das Programm wirklich beenden?", AppName + " Beenden", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = System.Windows.Forms.DialogResult.OK Then
                Try
                    s.Close()
                Catch ex As Exception
                End Try
                My.Application.DoEvents()
                My.Application.DoEvents()
                My.Application.DoEvents()
                End
            Else
                e.Cancel = True
            End If
            Exit Sub
        End If

        ' With an exit password the form closes only when the password dialog is not cancelled and
        ' EndPW is empty afterwards.
        If FrmEndePW.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Or EndPW <> "" Then
            e.Cancel = True
        Else
            s.Close()
            My.Application.DoEvents()
            My.Application.DoEvents()
            End
        End If
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        'Shutdown abfangen
        If m.Msg = WM_QUERYENDSESSION Then
            ' This flag makes FormClosing skip its prompts, so a system shutdown or logoff is not
            ' blocked by a dialog.
            SystemShutdown = True
        End If

        ' The base call keeps the default handling for every message, including the one flagged
        ' above.
        MyBase.WndProc(m)
    End Sub

End Class
