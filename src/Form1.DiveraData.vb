' Turns alarm JSON from a web API into incident records and forwards them as delimited field
' messages. ProcDiveraData deserializes an array of Divera_EinsatzV2 items and passes each one,
' with the user's group strings, to ProcDiveraEinsatz. That method builds an EDokuClass and
' resolves or creates its EID through EIDRefGet and EIDRefSet. It may replace the shared
' EinsatzAkt and run actions, may start an NBX request, and then emits one message per field
' through ProcDataEMon, the client server s and the master connection. ProcDiveraUnitData
' registers groups through AddFME, and the remaining handlers drive timers and labels.
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Security.Cryptography

Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Wraps the input in brackets when needed, then cuts the block between "items": and ,"sorting"
    ''' out of it and deserializes it as an array. Any exception is logged together with the raw
    ''' input.
    ''' </summary>
    Private Sub ProcDiveraEinsatzDataAll(S As String, URL As String, GrPri As String, GrRW As String, GrRO As String)
        Try
            If S.StartsWith("[") = False Then S = "[" & S & "]"
            ' "XX" is appended so the outer call's end marker "}XX" can match only the final brace
            ' of the extracted items text.
            Dim Items As String = XtractFirst(XtractFirst(S, """items"":", ",""sorting""") & "XX", ":", "}XX")
            Items = "[" & Items & "]"
            ' Accepts the data when the URL names the v2 alarms path or when both an "id" and a
            ' "title" key appear. Because this is Or rather than OrElse, both sides are always
            ' evaluated.
            If URL.Contains("api/v2/alarms") Or (S.Contains("""id""") And S.Contains("""title""")) Then
                Dim js As New JavaScriptSerializer()
                Dim jsU = js.Deserialize(Of Divera_EinsatzV2())(Items)
                Dim EinsatzAll As Divera_EinsatzAll() = js.Deserialize(Of Divera_EinsatzAll())(S)
            End If
        Catch ex As Exception
            ErrLogWrite("ProcDiveraEinsatzDataAll: " & ex.ToString & "=>" & S)
        End Try
    End Sub

    ''' <summary>
    ''' Takes the text of the "group" object, splits it into id:{...} entries, rebuilds each entry
    ''' as a JSON object with an id field, and registers it through AddFME(id, name, 1). The status
    ''' line is updated even when no group is found.
    ''' </summary>
    Private Sub ProcDiveraUnitData(S As String)
        Try
            If S.StartsWith("[") = False Then S = "[" & S & "]"
            Dim groups As String = GetInnerData(S, """group"":", "{", "}")
            Dim js As New JavaScriptSerializer()
            ' Blocks of 10 characters or fewer are treated as empty and skipped.
            If groups.Length > 10 Then
                ' The ",x" suffix makes a final closing brace split like the others. For example,
                ' 12:{"name":"A"},34:{"name":"B"} plus ",x" splits into three pieces, and the loop
                ' bound UBound - 1 drops the trailing "x" piece.
                groups = groups & ",x"
                If groups.Contains("},") Then
                    Dim Data2() As String = Split(groups, "},")
                    For i As Integer = 0 To UBound(Data2) - 1
                        ' pos > 0 requires a non-empty key before the first colon. Pieces without
                        ' one are skipped.
                        Dim pos As Integer = Data2(i).IndexOf(":")
                        If pos > 0 Then
                            Dim grID As String = Data2(i).Substring(0, pos)
                            Dim grDat As String = Data2(i).Substring(pos + 1)
                            If grDat.StartsWith("{") Then
                                ' For the piece 12:{"name":"A" this produces {"id":12,"name":"A"}.
                                ' The brace that the split removed is added back at the end.
                                grDat = "{""id"":" & grID & "," & grDat.TrimStart("{"c) & "}"
                                Dim grR As Divera_Group = js.Deserialize(Of Divera_Group)(grDat)
                                AddFME(grR.id, grR.name, 1)
                            End If
                        End If
                    Next
                End If
            End If
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
        Catch ex As Exception
            ErrLogWrite("ProcDiveraUnitData: " & ex.ToString & "=>" & S)
        End Try
    End Sub

    ''' <summary>
    ''' Deserializes S as an array of Divera_EinsatzV2 and hands each item, with lUser's primary, RW
    ''' and RO group strings, to ProcDiveraEinsatz. An exception in one item ends the loop, and the
    ''' raw text is logged.
    ''' </summary>
    Private Sub ProcDiveraData(S As String, URL As String, lUser As EDokuUserClass)
        Try
            ' Wrapping a single object in brackets lets it deserialize as a one-element array.
            If S.StartsWith("[") = False Then S = "[" & S & "]"

            If URL.Contains("einsatz.json") Or (S.Contains("""id""") And S.Contains("""title""")) Then 'Einsätze Divera v2
                Dim js As New JavaScriptSerializer()
                Dim jsU = js.Deserialize(Of Divera_EinsatzV2())(S)
                If jsU.Length > 0 Then
                    For i As Integer = LBound(jsU) To UBound(jsU)
                        ProcDiveraEinsatz(jsU(i), lUser.GruppePri, lUser.GruppenRW, lUser.GruppenRO)
                    Next
                End If
            End If

        Catch ex As Exception
            ErrLogWrite("ProcDiveraData: " & ex.ToString & "=>" & S)
        End Try
    End Sub

    ''' <summary>
    ''' Maps one alarm item onto an EDokuClass and, when it qualifies, onto the shared EinsatzAkt.
    ''' It then sends each non-empty field as its own coded message. Nothing happens when the
    ''' reference string is empty.
    ''' </summary>
    Private Sub ProcDiveraEinsatz(E As Divera_EinsatzV2, GrPri As String, GrRW As String, GrRO As String)
        'Einsatz Divera v2
        Dim einsatz As New EDokuClass
        Dim strasse As String = ""
        Dim ort As String = ""
        Dim hausnummer As String = ""
        Dim StNr As String = ""

        einsatz.LstReferenz = E.id.ToString

        If einsatz.LstReferenz <> "" Then
            ' A reference seen before gets its stored EID back, so repeated deliveries of the same
            ' alarm share one EID. An empty result leads to a new EID further down.
            einsatz.EID = EIDRefGet(einsatz.LstReferenz) '1. Variante wenn Referez schon bekannt
            If Not IsNothing(E.title) Then einsatz.StichwortText = E.title
            If Not IsNothing(E.group) AndAlso E.group.Count > 0 Then
                For i As Integer = 0 To E.group.Count - 1
                    ' Each group id is mapped through GetKennungName and the names are joined with
                    ' commas. The trailing comma is trimmed after the loop.
                    einsatz.Alarmschleifen &= GetKennungName(E.group(i).ToString) & ","
                Next
                einsatz.Alarmschleifen = einsatz.Alarmschleifen.TrimEnd(","c)
            End If
            If Not IsNothing(E.text) Then einsatz.Text = E.text
            ' CRLF, LF and CR all become "/" so the text stays on one line. For example,
            ' "A\r\nB\n" becomes "A/B/", and the later trim of slashes yields "A/B".
            einsatz.Text = einsatz.Text.Replace(vbCrLf, "/").Replace(vbLf, "/").Replace(vbCr, "/")
            einsatz.Text = DelimX(einsatz.Text.Trim)
            einsatz.Text = einsatz.Text.Trim("/"c).Trim
            einsatz.ZeitBeginn = Now
            Try
                ' ts_create is read as Unix seconds. Values at or below this threshold leave the
                ' start time at Now.
                If E.ts_create > 1578100000 Then
                    einsatz.ZeitBeginn = New DateTime(1970, 1, 1, 0, 0, 0, 0)
                    einsatz.ZeitBeginn = einsatz.ZeitBeginn.AddSeconds(E.ts_create).ToLocalTime
                End If
                ' A start time outside the current year ±1, or more than 30 days from now, is
                ' replaced by Now plus one minute. A conversion exception gets the same value.
                If einsatz.ZeitBeginn.Year < Now.Year - 1 Or einsatz.ZeitBeginn.Year > Now.Year + 1 _
                                    OrElse Math.Abs(Now.Subtract(einsatz.ZeitBeginn).TotalDays) > 30 Then
                    einsatz.ZeitBeginn = Now.AddMinutes(1)
                End If
            Catch ex As Exception
                einsatz.ZeitBeginn = Now.AddMinutes(1)
            End Try
            If Not IsNothing(E.address) Then
                einsatz.Ort = E.address

                StNr = E.address
                ' "Hauptstr. 5, Musterstadt" yields Ort "Musterstadt", Strasse "Hauptstr." and
                ' Hausnummer "5". Only the first two comma parts are used. Without a comma, Ort
                ' keeps the whole address and the street stays empty.
                If E.address.Contains(",") Then
                    Dim Data() As String = Split(E.address, ",")
                    ort = Data(1).Trim
                    StNr = Data(0).Trim
                    If StNr.Contains(" ") Then
                        strasse = StNr.Substring(0, StNr.LastIndexOf(" ")).Trim
                        hausnummer = StNr.Substring(StNr.LastIndexOf(" ")).Trim
                    End If

                    einsatz.Ort = ort
                    einsatz.Strasse = strasse
                    einsatz.Hausnummer = hausnummer
                End If
            End If

            If einsatz.EID = "" Then
                ' The new EID is the start time as yyyyMMddHHmmss followed by GetHash of the
                ' reference (length argument 5) and of EigeneID (length argument 2). EIDRefSet
                ' stores it so the lookup above finds it next time.
                einsatz.EID = einsatz.ZeitBeginn.ToString("yyyyMMddHHmmss") & GetHash(einsatz.LstReferenz, 5) & GetHash(EigeneID, 2) '2. Refernz erstmalig
                EIDRefSet(einsatz.LstReferenz, einsatz.EID, EigeneID)
            End If

            ' A foreign_id of one character or less is ignored.
            If Not IsNothing(E.foreign_id) AndAlso E.foreign_id.Length > 1 Then einsatz.EinsatzNr = E.foreign_id
            ' A non-zero latitude gives precision 2. Otherwise precision stays 0, which suppresses
            ' the code 18 message below.
            If Not IsNothing(E.lat) Then
                einsatz.ZielN = E.lat
                einsatz.ZielE = E.lng
                If E.lat <> 0 Then
                    einsatz.ZielPrecision = 2
                Else
                    einsatz.ZielPrecision = 0
                End If
            Else
                einsatz.ZielPrecision = 0
            End If


            ' The active incident is replaced in two cases. With none active, the new start must
            ' lie within the last 58 minutes and no more than 30 seconds ahead. With one active,
            ' the new start must be more than 4 minutes after it and within the last 60 minutes.
            ' For example, with an active incident at 10:00, a start at 10:03 is ignored and one
            ' at 10:05 replaces it.
            If (EinsatzAkt.Aktiv = 0 AndAlso Now.Subtract(einsatz.ZeitBeginn).TotalMinutes <= 58 And einsatz.ZeitBeginn < Now.AddSeconds(30)) _
                    Or (EinsatzAkt.Aktiv = 1 AndAlso einsatz.ZeitBeginn > EinsatzAkt.Zeit.AddMinutes(4) AndAlso Now.Subtract(einsatz.ZeitBeginn).TotalMinutes <= 60) Then
                EinsatzAkt = New EinsatzClass
                EinsatzAkt.Zeit = einsatz.ZeitBeginn
                EinsatzAkt.StichwortID = einsatz.StichwortID
                EinsatzAkt.StichwortText = einsatz.StichwortText
                EinsatzAkt.Text = einsatz.Text
                EinsatzAkt.Ort = einsatz.Ort
                EinsatzAkt.Strasse = einsatz.Strasse
                EinsatzAkt.StrasseNummer = StNr
                EinsatzAkt.Hausnummer = einsatz.Hausnummer
                EinsatzAkt.ZielPrecision = einsatz.ZielPrecision
                EinsatzAkt.ZielN = einsatz.ZielN
                EinsatzAkt.ZielE = einsatz.ZielE

                EinsatzAkt.MeldenderName = einsatz.MeldenderName
                EinsatzAkt.MeldenderTel = einsatz.MeldenderTelefon

                EinsatzAkt.Aktiv = 1

                ' The serialized, encrypted incident is broadcast only when clients are connected
                ' and AAFanALLE is positive. Actions run afterwards in either case.
                If sAAF.ClientCount > 0 And AAFanALLE > 0 Then
                    sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & vbNewLine, AAFServerKey))
                End If
                AktionenAusfuehren(EinsatzAkt)
            End If

            ' The NBX request is built only when NBXURL(1) is longer than 10 characters.
            If NBXURL(1).Length() > 10 Then
                Dim XY As String = ""
                Dim Txt As String = "$MSG"
                If einsatz.ZielN <> 0 Then
                    ' Coordinates are scaled to microdegrees and padded to 8 digits, so 50.123456
                    ' becomes 50123456. The "*" separates the street from the place, and the whole
                    ' string is capped at 140 characters.
                    XY = "$GPSN" & CInt(einsatz.ZielN * 1000000).ToString("00000000") & "E" & CInt(einsatz.ZielE * 1000000).ToString("00000000")
                    XY &= Trim(einsatz.Strasse & " " & einsatz.Hausnummer) & "*" ' Zwingender Trenner!
                    XY &= einsatz.Ort.Trim
                    If XY.Length > 140 Then XY = XY.Substring(0, 140)
                End If
                If einsatz.StichwortText <> "" Then Txt &= einsatz.StichwortText.Trim & "<BR>"
                If einsatz.Ort <> "" Then Txt &= einsatz.Ort.Trim & "<BR>"
                If einsatz.Strasse <> "" Then Txt &= Trim(einsatz.Strasse.Trim & " " & einsatz.Hausnummer) & "<BR>"
                If einsatz.Text <> "" Then Txt &= einsatz.Text.Trim
                ' Doubled <BR> tags from empty parts collapse into one, and the text is cut to 140
                ' characters.
                Txt = Txt.Trim.Replace("<BR><BR>", "<BR>")
                If Txt.Length > 140 Then Txt = Txt.Substring(0, 140)
                If DebugMode Then DebugLogWrite("GetNBX: " & XY & "/" & Txt)
                ' The request is sent only when its content differs from the last one and the
                ' start time is newer. The last content and time are recorded right after the
                ' request is started, so repeated polls of the same alarm do not resend it.
                If NBXLast(1) <> XY & Txt AndAlso einsatz.ZeitBeginn > NBXLastTS(1) Then
                    GetNBXzielAsync(1, XY, Txt)
                    NBXLast(1) = XY & Txt
                    NBXLastTS(1) = einsatz.ZeitBeginn
                End If
            End If
            Dim Pstr As String = ""
            Dim EmpfaengerPstr As String = ""
            ' strAbsender, strZeit, strCode, strCodeTyp, strGruppen
            Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "111" & Delimiter & "+" & Delimiter & GrPri & Delimiter2 & GrRW & Delimiter2 & GrRO

            ' Each message has the form EID, time, EigeneID, code, "+", payload. For code 111 the
            ' payload is the three group strings joined with Delimiter2. A message is logged and
            ' forwarded to the recipients from EinsatzGruppen and to a connected master only when
            ' ProcDataEMon returns more than 1.
            If ProcDataEMon(Pstr, "DIVERA") > 1 Then
                LogWrite(Pstr, "")
                If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                EmpfaengerPstr = EinsatzGruppen(einsatz.EID)
                s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 111, 0, "xxx")
                If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
            End If

            '  10: Einsatznummer
            '  11: ort
            '  12: strasse
            '  13: hausnummer
            '  14: text/beschreibung
            '  15: stichwort
            EmpfaengerPstr = EinsatzGruppen(einsatz.EID)
            ' The field messages follow the same pattern, and each is sent only when its field is
            ' non-empty. Codes 111, 11 and 12 pass "DIVERA" to ProcDataEMon, while the later codes
            ' pass an empty string.
            If einsatz.Ort <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "11" & Delimiter & "+" & Delimiter & einsatz.Ort
                If ProcDataEMon(Pstr, "DIVERA") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 11, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            If einsatz.Strasse <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "12" & Delimiter & "+" & Delimiter & einsatz.Strasse
                If ProcDataEMon(Pstr, "DIVERA") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 12, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            If einsatz.Hausnummer <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "13" & Delimiter & "+" & Delimiter & einsatz.Hausnummer
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 13, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            If einsatz.Text <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "14" & Delimiter & "+" & Delimiter & einsatz.Text
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 14, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            If einsatz.StichwortText <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "15" & Delimiter & "+" & Delimiter & einsatz.StichwortText
                ' When StichwortID is set, it is appended after a "*".
                If einsatz.StichwortID <> "" Then Pstr &= "*" & einsatz.StichwortID
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 15, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            If einsatz.EinsatzNr <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "10" & Delimiter & "+" & Delimiter & einsatz.EinsatzNr
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 10, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If


            ' Code 16 is always produced, with the start time itself as the payload.
            Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "16" & Delimiter & "+" & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss")
            If ProcDataEMon(Pstr, "") > 1 Then
                LogWrite(Pstr, "")
                If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 16, 0, "xxx")
                If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
            End If


            '  18: Ziel geo in MikroGrad, Genauigkeit in 0-5 (WGS84)
            If einsatz.ZielPrecision > 0 Then
                ' CInt rounds the scaled coordinates to whole microdegrees, so 8.6543214 becomes
                ' 8654321. The precision value follows after Delimiter2.
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "18" & Delimiter & "+" & Delimiter & CInt(einsatz.ZielN * 1000000).ToString & Delimiter2 & CInt(einsatz.ZielE * 1000000) & Delimiter2 & einsatz.ZielPrecision.ToString
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 18, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If

            ' 104: Einsatzreferenz Extern
            Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "104" & Delimiter & "+" & Delimiter & einsatz.LstReferenz
            ' Code 104 is always produced and carries the external reference.
            If ProcDataEMon(Pstr, "") > 1 Then
                LogWrite(Pstr, "")
                If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 104, 0, "xxx")
                If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
            End If


            ' Code 27 carries the comma-joined group names built earlier.
            If einsatz.Alarmschleifen <> "" Then
                Pstr = einsatz.EID & Delimiter & einsatz.ZeitBeginn.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "27" & Delimiter & "+" & Delimiter & einsatz.Alarmschleifen
                If ProcDataEMon(Pstr, "") > 1 Then
                    LogWrite(Pstr, "")
                    If Not Pstr.EndsWith(vbNewLine) Then Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EmpfaengerPstr, edServerKey, 27, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' On each tick, when the SSL client is connected and its websocket has started, it sends
    ''' WSSencodeMessage("2", 1, False). Exceptions are swallowed so the timer keeps firing.
    ''' </summary>
    Private Sub TimerSSLclient_Tick(sender As Object, e As EventArgs) Handles TimerSSLclient.Tick
        Try
            If SSLCl IsNot Nothing AndAlso SSLCl.IsConnected AndAlso SSLCl.WebSocketStarted Then
                SSLCl.SendDataByte(WSSencodeMessage("2", 1, False))
            End If

        Catch ex As Exception

        End Try
    End Sub

    Private Sub lblFMSServer_Click(sender As Object, e As EventArgs) Handles lblFMSServer.Click
        UpdateListView()
    End Sub

    Private Sub TimerUpdateListView_Tick(sender As Object, e As EventArgs) Handles TimerUpdateListView.Tick
        ' The flag is cleared before the update, so several requests between ticks cause only one
        ' refresh.
        If UpdateListViewNeeded > 0 Then
            UpdateListViewNeeded = 0
            UpdateListView()
        End If
    End Sub

    Private Sub lblFehler_Click(sender As Object, e As EventArgs) Handles lblFehler.Click
        ' Clicking the error label simply hides it.
        lblFehler.Visible = False
    End Sub
End Class
