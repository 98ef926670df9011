' Routes incoming traffic among three channels. JSON from the TETRA control connection is split by
' its "type" tag. Radio records update the TCgeraet slots; status and position records go to
' SetStatus and ProcGPSStatus; SDS and call records are re-sent, encrypted, to AAF clients. Text
' commands from AAF clients that start with ":TC:" become JSON SDS requests on whichever TETRA
' connection is up. ProcData splits delimited incident records and stores them in the per-EID
' Paket slot table. Selected keys are also mirrored into EListe and, for fresh messages, into
' EinsatzAkt.
Imports System.Globalization
Imports System.Net.Mail
Imports System.Net.Sockets
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Security.Cryptography
Imports EVA_Server.TCPsck
Imports System.IO.Ports

Partial Class Form1
    Inherits Form

    ''' <summary>
    ''' Each "type" block below is tested on its own by substring, so one text can pass through
    ''' several of them. Any exception (bad JSON, empty array, failing handler) ends the whole call
    ''' and is written to the error log.
    ''' </summary>
    Private Sub ProcDataTETRAcontrol(T As String)
        Try
            T = T.Trim
            ' A single object such as {"type":"sds",...} becomes [{"type":"sds",...}], so every
            ' Deserialize call below can target an array type.
            If T.StartsWith("[") = False Then T = "[" & T & "]"
            ' The match is literal: it needs the exact text "type":"radio" directly followed by a
            ' comma, with no spaces around the colon.
            If T.Contains(Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "radio" & Chr(34) & ",") Then
                Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim aryDevs = serializer.Deserialize(Of WSdev())(T)

                ' Snapshot of the indices in slots 1 to 4, compared with s2 after the update to
                ' decide whether AAF clients must be told.
                Dim s1 As String = TCgeraet(1).Idx.ToString & TCgeraet(2).Idx.ToString & TCgeraet(3).Idx.ToString & TCgeraet(4).Idx.ToString
                For i = LBound(aryDevs) To UBound(aryDevs)
                    Dim idx As Integer = aryDevs(i).radioID
                    ' radioID is used directly as the slot index, and records outside the TCgeraet
                    ' bounds are ignored.
                    If idx >= 0 And idx <= UBound(TCgeraet) Then
                        TCgeraet(idx).Idx = aryDevs(i).radioID
                        TCgeraet(idx).GSSI = aryDevs(i).GSSI
                        TCgeraet(idx).GSSIname = aryDevs(i).GSSIname
                        ' Boolean switches from the JSON are stored as 1/0 flags.
                        If aryDevs(i).enaHMD = True Then TCgeraet(idx).HomeDisplay = 1 Else TCgeraet(idx).HomeDisplay = 0
                        If aryDevs(i).enaLIP = True Then TCgeraet(idx).LIP = 1 Else TCgeraet(idx).LIP = 0
                        If aryDevs(i).enaSDSRC = True Then TCgeraet(idx).RC = 1 Else TCgeraet(idx).RC = 0
                        If aryDevs(i).enaCallOut = True Then TCgeraet(idx).CallOut = 1 Else TCgeraet(idx).CallOut = 0
                        TCgeraet(idx).Mode = aryDevs(i).mode
                        TCgeraet(idx).Name = aryDevs(i).radioName
                        ' An inactive radio (active < 1) replaces the slot with a fresh object,
                        ' discarding the values just copied in.
                        If aryDevs(i).active < 1 Then TCgeraet(idx) = New TETRAgeraetClass
                    End If
                Next

                Dim s2 As String = TCgeraet(1).Idx.ToString & TCgeraet(2).Idx.ToString & TCgeraet(3).Idx.ToString & TCgeraet(4).Idx.ToString

                ' Broadcasts only when a slot index changed, an AAF port is configured and at
                ' least one client is connected.
                If s1 <> s2 AndAlso AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                    Try
                        Dim senddata As String = ""
                        For i = 1 To 4
                            ' Only occupied slots (Idx > 0) are appended, each preceded by
                            ' Delimiter.
                            If TCgeraet(i).Idx > 0 Then senddata = senddata & Delimiter & TCgeraet(i).ToString
                        Next
                        ' The line is ":KA:", a de-DE formatted timestamp and the slot strings,
                        ' ended by CRLF and encrypted with AAFServerKey. Send errors are swallowed
                        ' so UpdateTCstatus still runs.
                        sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New System.Globalization.CultureInfo("de-DE")) & senddata & vbCrLf, AAFServerKey))
                    Catch ex As Exception
                    End Try
                End If

                UpdateTCstatus()
            End If

            If T.Contains(Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "sds" & Chr(34) & ",") Then
                Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim arySDS = serializer.Deserialize(Of WSsds())(T)

                ' Indexing element 0 throws on an empty array; the outer Catch logs that case.
                If Not IsNothing(arySDS(0)) Then
                    For i = LBound(arySDS) To UBound(arySDS)
                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            ' CR and LF are removed from the text so that each SDS stays a single
                            ' CRLF-terminated line for the clients.
                            sAAF.SendToAllClients(Encrypt(":TC:" & Delimiter & "SDSIN" & Delimiter & arySDS(i).radioID & Delimiter & arySDS(i).srcSSI & Delimiter & DelimX(arySDS(i).text.Replace(vbCr, "").Replace(vbLf, "")) & vbCrLf, AAFServerKey))
                        End If
                    Next
                End If

            End If

            If T.Contains(Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "call" & Chr(34) & ",") Then
                Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim aryCall = serializer.Deserialize(Of WScall())(T)

                If Not IsNothing(aryCall(0)) Then
                    For i = LBound(aryCall) To UBound(aryCall)

                        If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then
                            ' Start and end times are sent as DateTime.ToBinary values, which a
                            ' receiver can restore with DateTime.FromBinary.
                            sAAF.SendToAllClients(Encrypt(":TC:" & Delimiter & "CALL" & Delimiter & aryCall(i).radioID & Delimiter & aryCall(i).ID & Delimiter & aryCall(i).destSSI & Delimiter & aryCall(i).destName &
Delimiter & aryCall(i).srcSSI & Delimiter & aryCall(i).srcName & Delimiter & aryCall(i).srcOPTA & Delimiter & aryCall(i).radioName & Delimiter &
aryCall(i).tsStart.ToBinary.ToString & Delimiter & aryCall(i).tsEnd.ToBinary.ToString & vbCrLf, AAFServerKey))
                        End If

                    Next
                End If
            End If

            If T.Contains(Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "status" & Chr(34) & ",") Then
                Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim arySTA = serializer.Deserialize(Of WSstatus())(T)

                If Not IsNothing(arySTA(0)) Then
                    For i = LBound(arySTA) To UBound(arySTA)

                        ' And binds tighter than Or here, so only status values 1 to 4 and 6 to 8
                        ' pass; 0, 5, 9 and non-numeric text (Val gives 0) are dropped.
                        If CInt(Val(arySTA(i).status)) > 0 And CInt(Val(arySTA(i).status)) < 5 Or CInt(Val(arySTA(i).status)) > 5 And CInt(Val(arySTA(i).status)) < 9 Then
                            ' The timestamp is shifted by the local UTC offset valid at that
                            ' moment. For example, 10:00 with an offset of +2 h becomes 12:00.
                            arySTA(i).ts = arySTA(i).ts.Add(TimeZoneInfo.Local.GetUtcOffset(arySTA(i).ts))
                            ' write to Status

                            SetStatus(arySTA(i).srcSSI, CInt(arySTA(i).status), arySTA(i).ts)
                        End If
                    Next
                End If
            End If

            If T.Contains(Chr(34) & "type" & Chr(34) & ":" & Chr(34) & "pos" & Chr(34) & ",") Then
                Dim serializer = New System.Web.Script.Serialization.JavaScriptSerializer()
                Dim aryPOS = serializer.Deserialize(Of WSpos())(T)

                If Not IsNothing(aryPOS(0)) Then
                    For i = LBound(aryPOS) To UBound(aryPOS)
                        ' The point is built with X = longitude and Y = latitude, both narrowed to
                        ' Single.
                        ProcGPSStatus(aryPOS(i).srcSSI, New PointF(CSng(aryPOS(i).Lon), CSng(aryPOS(i).Lat)))
                    Next
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("ProcDataTETRAcontrol: " & ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Forwards AAF commands to the TETRA connection. When both clients are connected, TCClS wins
    ''' because its check runs last.
    ''' </summary>
    Public Sub ProcDataAAFTC(T As String)
        Try
            Dim toClient As Integer = 0
            ' Leaves at once when neither client object exists or neither is connected.
            If IsNothing(TCCl) And IsNothing(TCClS) Then Exit Sub
            If Not IsNothing(TCCl) AndAlso TCCl.IsConnected Then toClient = 1
            If Not IsNothing(TCClS) AndAlso TCClS.IsConnected Then toClient = 2
            If toClient = 0 Then Exit Sub

            ' Expected form: ":TC:", then a command name, then fields, all joined by Delimiter.
            If T.StartsWith(":TC:") AndAlso T.Contains(Delimiter) Then
                Dim ary() = Split(T.Trim, Delimiter)
                ' LIP needs at least four fields: ary(2) is the radio index and ary(3) is the
                ' destination SSI. The request is an SDS with protocol 10 and fixed text.
                If UBound(ary) > 2 AndAlso ary(1) = "LIP" Then
                    Dim req As New WSsds
                    req.radioID = CInt(Val(ary(2)))
                    req.destSSI = ary(3).Trim
                    req.text = "LOCATION REPORT REQUEST"
                    req.ProtocolID = 10

                    If toClient = 1 Then TCCl.SendDataByte(WSSencodeMessage(ToJSON(req), 1, False))
                    If toClient = 2 Then TCClS.SendDataByte(WSSencodeMessage(ToJSON(req), 1, False))

                End If

                ' SDS needs at least eight fields: radio in ary(2), destination in ary(3),
                ' protocol in ary(4) and text in ary(7). ary(5) and ary(6) are not read, and
                ' ary(8) is an optional remark.
                If UBound(ary) > 6 AndAlso ary(1) = "SDS" Then
                    Dim req As New WSsds
                    req.radioID = CInt(Val(ary(2)))
                    req.destSSI = ary(3).Trim
                    req.ProtocolID = CInt(Val(ary(4)))
                    req.text = ary(7).Trim
                    If UBound(ary) > 7 Then req.remark = ary(8)
                    If toClient = 1 Then TCCl.SendDataByte(WSSencodeMessage(ToJSON(req), 1, False))
                    If toClient = 2 Then TCClS.SendDataByte(WSSencodeMessage(ToJSON(req), 1, False))
                End If

            End If
        Catch ex As Exception
            ErrLogWrite("ProcDataAAFTC: " & T & " / " & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Fields are EID in ary(0), timestamp in ary(1), key in ary(3) and payload in ary(5). The
    ''' result is the key when it is handled, -1 for a duplicate, stale record or "----" marker, -2
    ''' for the delete code, and 0 on error, on too few fields (the function falls through) or on an
    ''' empty permission group.
    ''' </summary>
    Private Function ProcData(T As String, NoRefresh As Boolean, GruppePRI As String, GruppeRW As String, GruppeRO As String, Optional CheckTimeStamp As Boolean = False, Optional SOURCE As String = "") As Integer
        Dim KeyNr As Integer = 0
        Dim EID As String = ""
        Dim ary() As String = Split(T, Delimiter)
        If ary(0) IsNot Nothing AndAlso UBound(ary) >= 5 Then
            Try
                Dim Key As Integer = CInt(Val(ary(3)))
                ' Keys below 10, and key 90, are returned without being stored; for example, key 5
                ' returns 5.
                If Key < 10 Or Key = 90 Then Return Key
                KeyNr = Key
                EID = ary(0)
                ' The delete-code test must come before the general "----" test, or the -2 case
                ' would be caught as -1.
                If Key = 10 AndAlso LoeschCode <> "" AndAlso ary(5).StartsWith("----" & LoeschCode) Then Return -2
                If Key = 10 AndAlso ary(5).StartsWith("----") Then Return -1

                ' Both tables are addressed by the indices that PaketNr and EListeNr return for
                ' this EID.
                Dim PaketIdx As Integer = PaketNr(EID)
                Dim EListeIdx As Integer = EListeNr(EID)
                Dim ts As DateTime = Now
                Try
                    ' If the timestamp cannot be parsed, the current time is used instead.
                    ts = DateTime.Parse(ary(1))
                    ts = CDate(ary(1))
                Catch ex As Exception
                    ts = Now
                End Try

                ' Keys 10 to 39 and 101 to 199 (And before Or) keep one record per key: a newer
                ' record overwrites the slot holding the same key.
                If Key < 40 Or Key > 100 And Key < 200 Then
                    For i = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(PaketIdx, i) IsNot Nothing AndAlso Paket(PaketIdx, i) <> "" Then
                            If Paket(PaketIdx, i) = T Then Return -1
                            Dim aryOld() As String = Split(Paket(PaketIdx, i), Delimiter)
                            ' With CheckTimeStamp set, the replacement must be strictly newer; an
                            ' equal or older timestamp returns -1.
                            If UBound(aryOld) > 2 AndAlso aryOld(3) = ary(3) Then
                                If CheckTimeStamp Then
                                    Dim tsOld As DateTime
                                    Try
                                        tsOld = CDate(aryOld(1))
                                    Catch ex As Exception
                                        ' An unparsable stored timestamp counts as 1 January 2000,
                                        ' so almost any new record beats it.
                                        tsOld = CDate("01.01.2000 00:00:00")
                                    End Try
                                    If DateTime.Compare(ts, tsOld) <= 0 Then Return -1
                                End If
                                ' A 111 record with an empty primary group keeps the existing
                                ' permissions and returns 0.
                                If Key = 111 AndAlso Split(ary(5), Delimiter2)(0).Trim = "" Then Return 0
                                Paket(PaketIdx, i) = T
                                Exit For
                            End If
                        Else
                            ' For a new EID (empty slot 0) and a non-111 record, a 111 permissions
                            ' record is built in slot 0 first. It is logged, sent to clients and
                            ' to the master, and T then goes into slot 1. This relies on Paket's
                            ' second dimension starting at 0.
                            If i = 0 And Not Key = 111 AndAlso GruppePRI <> "" Then
                                ' Layout: EID, the timestamp as dd.MM.yy HH:mm:ss, EigeneID,
                                ' "111", "+", then the primary, RW and RO groups joined by
                                ' Delimiter2.
                                Paket(PaketIdx, 0) = EID & Delimiter & ts.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "111" & Delimiter & "+" & Delimiter & GruppePRI & Delimiter2 & GruppeRW & Delimiter2 & GruppeRO
                                LogWrite(Paket(PaketIdx, 0), "")
                                s.SendToAllClients(Paket(PaketIdx, 0) & vbCrLf, GruppePRI, "$" & GruppeRW, "$" & GruppeRO, edServerKey, Key, 0)
                                If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Paket(PaketIdx, 0), MasterServerKey) & vbCrLf)
                                i = 1
                            End If
                            Paket(PaketIdx, i) = T
                            Exit For
                        End If
                    Next

                    ' Key 104 passes its payload, the EID and ary(2) to EIDRefSet.
                    If Key = 104 Then EIDRefSet(ary(5), EID, ary(2))

                    If Not IsNothing(EListe(EListeIdx)) And Not NoRefresh Then
                        EListe(EListeIdx).ZeitUpdate = Now
                        EListe(EListeIdx).MasterSlaveSync = 1
                    End If

                    ' Keys 10 to 20 and key 111 also update the incident list entry. A missing
                    ' entry is created with the groups given by the caller.
                    If Key >= 10 And Key <= 20 Or Key = 111 Then
                        If EListe(EListeIdx) Is Nothing Then
                            EListe(EListeIdx) = New EDokuListeClass
                            EListe(EListeIdx).GruppePri = GruppePRI
                            EListe(EListeIdx).GruppenRW = GruppeRW
                            EListe(EListeIdx).GruppenRO = GruppeRO
                            If SOURCE <> "" Then EListe(EListeIdx).SOURCE = SOURCE
                            If SOURCE = "DIVERA" Then EListe(EListeIdx).DiveraAlarmSent = 1
                        End If
                        EListe(EListeIdx).EID = EID
                        If Key = 10 Then EListe(EListeIdx).EinsatzNr = ary(5)
                        If Key = 11 Then EListe(EListeIdx).Ort = ary(5)
                        If Key = 12 Then EListe(EListeIdx).Strasse = ary(5)
                        If Key = 13 Then EListe(EListeIdx).Hausnummer = ary(5)
                        If Key = 14 Then EListe(EListeIdx).Text = ary(5)
                        If Key = 15 Then EListe(EListeIdx).StichwortText = ary(5)
                        ' Times are parsed as de-DE. A parse failure jumps to the outer Catch and
                        ' returns 0, although Paket has already been updated.
                        If Key = 16 Then EListe(EListeIdx).ZeitBeginn = DateTime.Parse(ary(5), New System.Globalization.CultureInfo("de-DE"))
                        If Key = 17 Then EListe(EListeIdx).ZeitEnde = DateTime.Parse(ary(5), New System.Globalization.CultureInfo("de-DE"))
                        ' The 111 payload is primary, RW and optional RO groups. An empty primary
                        ' falls back to GruppePRI, and if that is empty too the call returns 0.
                        If Key = 111 And ary(5).Contains(Delimiter2) Then
                            Dim aryGruppen() As String = Split(ary(5), Delimiter2)
                            If aryGruppen(0).Trim = "" Then aryGruppen(0) = GruppePRI
                            If aryGruppen(0).Trim = "" Then Return 0
                            EListe(EListeIdx).GruppePri = aryGruppen(0)
                            EListe(EListeIdx).GruppenRW = aryGruppen(1)
                            If UBound(aryGruppen) > 1 Then EListe(EListeIdx).GruppenRO = aryGruppen(2)
                            EListe(EListeIdx).PermissionChanged = True
                            If SOURCE <> "" Then EListe(EListeIdx).SOURCE = SOURCE
                        End If
                        If SOURCE = "DIVERA" Then EListe(EListeIdx).DiveraAlarmSent = 1
                        EinsatzListeAktualisiert = 1
                        UpdateListViewNeeded = 1

                        Try
                            Dim tsMsg As DateTime = DateTime.Parse(ary(1))
                            ' The live incident is changed only when the message is under 330
                            ' seconds old and eDokuAutoZeit was set within the last 20 seconds.
                            If Now.Subtract(tsMsg).TotalSeconds < 330 And Now.Subtract(eDokuAutoZeit).TotalSeconds < 20 Then
                                EinsatzAkt.Aktiv = 1
                                If Key = 11 Then EinsatzAkt.Ort = ary(5)
                                If Key = 12 Then
                                    EinsatzAkt.Strasse = ary(5)
                                    ' StrasseNummer takes the street only when empty; the house
                                    ' number is appended if not already contained, e.g. "Hauptstr"
                                    ' and "5" give "Hauptstr 5".
                                    If EinsatzAkt.StrasseNummer.Trim = "" Then EinsatzAkt.StrasseNummer = ary(5)
                                End If
                                If Key = 13 Then
                                    EinsatzAkt.Hausnummer = ary(5)
                                    If Not EinsatzAkt.StrasseNummer.Contains(EinsatzAkt.Hausnummer) And EinsatzAkt.StrasseNummer.Trim <> "" Then EinsatzAkt.StrasseNummer &= " " & EinsatzAkt.Hausnummer
                                End If
                                If Key = 14 Then EinsatzAkt.Text = ary(5)
                                If Key = 15 Then EinsatzAkt.StichwortText = ary(5)
                                If Key = 16 Then EinsatzAkt.Zeit = DateTime.Parse(ary(5), New System.Globalization.CultureInfo("de-DE"))
                                If Key = 18 AndAlso ary(5).Contains(Delimiter2) Then
                                    ' Key 18 carries three Delimiter2 fields: north and east in
                                    ' millionths of a degree plus a precision. For example,
                                    ' 52520000, 13400000 and 50 give 52.52, 13.4 and 50.
                                    Dim aryZiel() As String = ary(5).Split(Delimiter2)
                                    If UBound(aryZiel) = 2 Then
                                        EinsatzAkt.ZielN = Val(aryZiel(0)) / 1000000
                                        EinsatzAkt.ZielE = Val(aryZiel(1)) / 1000000
                                        EinsatzAkt.ZielPrecision = CInt(Val(aryZiel(2)))
                                    End If
                                End If
                            End If
                        Catch ex As Exception
                            ' Failures here are logged under a separate tag and do not stop the
                            ' list update below.
                            ErrLogWrite("ProcDataAktuell: " & T & " / " & ex.ToString)
                        End Try

                        If Not NoRefresh Then UpdateListView()
                    End If

                ElseIf Key = 42 Or Key = 43 Or Key = 45 Or Key = 46 Or Key = 61 Or Key = 66 Or Key = 71 Then
                    ' These keys can hold several records each. A record replaces the slot with
                    ' the same key and the same first Delimiter2 subfield, or else takes the first
                    ' empty slot.
                    For i = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(PaketIdx, i) IsNot Nothing AndAlso Paket(PaketIdx, i) <> "" Then
                            If Paket(PaketIdx, i) = T Then Return -1
                            Dim aryOld() As String = Split(Paket(PaketIdx, i), Delimiter)
                            If UBound(aryOld) > 4 And UBound(ary) > 4 AndAlso aryOld(3) = ary(3) AndAlso aryOld(5).Contains(Delimiter2) AndAlso ary(5).Contains(Delimiter2) Then
                                Dim aryNewSub() As String = Split(ary(5), Delimiter2)
                                Dim aryOldSub() As String = Split(aryOld(5), Delimiter2)
                                If aryNewSub(0) IsNot Nothing AndAlso aryOldSub(0) IsNot Nothing AndAlso aryNewSub(0) = aryOldSub(0) Then
                                    If CheckTimeStamp Then
                                        Dim tsOld As DateTime
                                        Try
                                            tsOld = CDate(aryOld(1))
                                        Catch ex As Exception
                                            tsOld = CDate("01.01.2000 00:00:00")
                                        End Try
                                        ' Unlike the single-record branch, an equal timestamp is
                                        ' accepted here; only an older one returns -1.
                                        If DateTime.Compare(ts, tsOld) < 0 Then Return -1
                                    End If
                                    Paket(PaketIdx, i) = T
                                    Exit For
                                End If
                            End If
                        Else
                            Paket(PaketIdx, i) = T
                            Exit For
                        End If
                    Next

                    If Not IsNothing(EListe(EListeIdx)) And Not NoRefresh Then EListe(EListeIdx).ZeitUpdate = Now

                ElseIf Key < 90 Or Key > 200 And Key < 300 Then
                    ' Remaining keys 40 to 89 and 201 to 299 are append-only, and only exact
                    ' duplicates are rejected. Keys 100, 200 and 300 or more are not stored, but
                    ' the key is still returned.
                    For i = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(PaketIdx, i) = T Then Return -1
                        If Paket(PaketIdx, i) Is Nothing Then
                            Paket(PaketIdx, i) = T
                            Exit For
                        End If
                    Next
                End If

            Catch ex As Exception
                ' After an exception the result is 0, even when Paket or EListe were already
                ' partly changed.
                ErrLogWrite("ProcData: " & T & " / " & ex.ToString)
                Return 0
            End Try
            Return KeyNr
        End If
    End Function

End Class
