' Processes finished web downloads, sends incident report e-mails over SMTP, and keeps the unit,
' personnel and material slot arrays of an EDokuClass up to date. wbCompletedURL picks a handler
' by substrings of the requested URL and then disposes the web client. SendeEinsatzMail runs on
' the UI thread. It rebuilds an EDokuClass from the stored packet rows of one incident, builds the
' subject, body and recipient lists, and hands the message to an asynchronous send.
' SMTP_SendCompleted logs the outcome and disposes the SMTP client. The three Update methods share
' one find-or-first-free-slot routine and are called here for record types 42 to 44.
Imports System.Threading
Imports System.Net
Imports System.Net.Mail
Imports System.ComponentModel
Imports System.Web


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ' ------------------------
    ' *** Einsatz Web-Siten ***
    ' ------------------------

#Region "Web Client & Web Requests"
    ''' <summary>
    ''' The sender is the CGWebClient that started the download. Its URLorg selects the handler and
    ''' its Tile selects the output target. A cancelled download skips all processing but still
    ''' reaches the Dispose at the end.
    ''' </summary>
    Private Sub wbCompletedURL(sender As Object, e As DownloadStringCompletedEventArgs)
        Dim wb As CGWebClient = sender

        If e.Cancelled = False Then
            If e.Error IsNot Nothing Then
                If DebugMode Then DebugLogWrite("URL Result Error:" & e.Error.ToString() & "/" & e.Error.Message)
                ' Both branches write the same log line; only a URL-specific status text follows.
                If e.Error.Message.Contains("(404)") Then
                    ErrLogWrite("WbCompletedURL-Err: " & e.Error.ToString & "/" & e.Error.Message)
                Else
                    ErrLogWrite("WbCompletedURL-Err: " & e.Error.ToString & "/" & e.Error.Message)
                End If
                If wb.URLorg.ToLower.Contains("feuersoftware") Then StatuseMonitor(Now.ToString("HH:mm:ss") & " - FehlerFS!")
                ' This check is case-sensitive and matches any URL containing "247", so URLs
                ' containing "divera247" and "staging247" both get this status text.
                If wb.URLorg.Contains("247") Then StatuseMonitor(Now.ToString("HH:mm:ss") & " - Fehler247!")
            Else
                If DebugMode Then DebugLogWrite("URL Result:" & e.Result)
                If wb.URLorg.ToLower.Contains("divera247") Then
                    If wb.URLorg.ToLower.Contains("api/last-alarm") Then
                        ' An empty Tile sends the result to the three eDoku XML file fields.
                        ' Otherwise the Tile is the only target and the other two are passed as
                        ' empty strings.
                        If wb.Tile = "" Then
                            ProcDiveraEinsatzDataLast(e.Result, wb.URLorg, eDokuXMLFileGrPri, eDokuXMLFileGrRW, eDokuXMLFileGrRO)
                        Else
                            ProcDiveraEinsatzDataLast(e.Result, wb.URLorg, wb.Tile, "", "")
                        End If
                    End If
                    ' The "api/v2/pull/all" unit data is only handled for "divera247" URLs, not
                    ' for "staging247" ones.
                    If wb.URLorg.ToLower.Contains("api/v2/pull/all") Then
                        ProcDiveraUnitData(e.Result)
                    End If
                End If
                If wb.URLorg.ToLower.Contains("staging247") Then
                    If wb.URLorg.ToLower.Contains("api/last-alarm") Then
                        If wb.Tile = "" Then
                            ProcDiveraEinsatzDataLast(e.Result, wb.URLorg, eDokuXMLFileGrPri, eDokuXMLFileGrRW, eDokuXMLFileGrRO)
                        Else
                            ProcDiveraEinsatzDataLast(e.Result, wb.URLorg, wb.Tile, "", "")
                        End If
                    End If
                End If
                If wb.URLorg.ToLower.Contains("feuersoftware") Then
                    ProcFSResult(e.Result)
                End If
            End If
        End If

        ' The client is disposed after every completion, whether it succeeded, failed or was
        ' cancelled.
        wb.Dispose()
        wb = Nothing
    End Sub

#End Region


    ' -----------------------
    ' *** Einsatz eMailing ***
    ' -----------------------

#Region "SMTP e-Mailing"

    ''' <summary>
    ''' Called from a non-UI thread, it calls itself again through Invoke on the form's thread and
    ''' blocks until that call returns.
    ''' </summary>
    Public Sub SendeEinsatzMail(ByVal EID As String, ByVal MailTo As String, ByVal MailSubj As String, ByVal MailOpt As MailOptionen)
        If Me.InvokeRequired Then
            Dim d As New SendeEinsatzMailDelegate(AddressOf SendeEinsatzMail)
            Me.Invoke(d, New Object() {EID, MailTo, MailSubj, MailOpt})
        Else
            ' If no SMTP server or sender address is configured, the call does nothing and logs
            ' nothing.
            If SMTPServer = "" Or SMTPFrom = "" Then
            Else

                Try
                    ' ** Set def e-Mail Subject
                    If MailSubj = "" Then MailSubj = AppVendor.Replace("dravaZa", "e:LION") & " Einsatzbericht"
                    ' Any option value below 1 falls back to MailOptionen.Alle.
                    If MailOpt < 1 Then MailOpt = MailOptionen.Alle

                    ' ** Retrieve latest Einsatz Data
                    Dim j = PaketNr(EID)

                    ' ** -- Einsatzdaten aus Online Paket-Daten einholen ** --
                    Dim EDMail As New EDokuClass
                    EDMail.EID = EID
                    ' Row j of the two-dimensional Paket array holds this incident's records. Each
                    ' cell splits on Delimiter: field 3 is the record type, field 4 the action,
                    ' field 5 the value, and fields 1 and 2 go into message keys. Records are read
                    ' in column order, so a later record of the same type overwrites an earlier
                    ' one. A non-numeric type gives Val = 0 and matches no branch.
                    For P = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(j, P) IsNot Nothing AndAlso Paket(j, P) <> "" Then
                            Dim PE() As String = Split(Paket(j, P), Delimiter)
                            If Val(PE(3)) = 10 Then EDMail.EinsatzNr = PE(5)
                            If Val(PE(3)) = 11 Then EDMail.Ort = PE(5)
                            If Val(PE(3)) = 12 Then EDMail.Strasse = PE(5)
                            If Val(PE(3)) = 13 Then EDMail.Hausnummer = PE(5)
                            If Val(PE(3)) = 14 Then EDMail.Text = PE(5)
                            If Val(PE(3)) = 15 Then EDMail.StichwortText = PE(5)
                            ' DateTime.Parse throws on an unparsable time; the outer Catch then
                            ' logs it and no mail is sent.
                            If Val(PE(3)) = 16 Then EDMail.ZeitBeginn = DateTime.Parse(PE(5))
                            If Val(PE(3)) = 17 Then EDMail.ZeitEnde = DateTime.Parse(PE(5))
                            If Val(PE(3)) = 18 And PE(5).Contains(Delimiter2) Then
                                Dim NEW2 As String() = PE(5).Split(Delimiter2)
                                If UBound(NEW2) = 2 Then
                                    ' Coordinates arrive as integers times one million, e.g.
                                    ' "48137154" becomes 48.137154. The record is used only if it
                                    ' has exactly three Delimiter2 parts.
                                    EDMail.ZielN = Val(NEW2(0)) / 1000000
                                    EDMail.ZielE = Val(NEW2(1)) / 1000000
                                    EDMail.ZielPrecision = Val(NEW2(2))
                                End If
                            End If
                            If Val(PE(3)) = 19 Then EDMail.Kostenpflichtig = Val(PE(5))
                            If Val(PE(3)) = 20 Then EDMail.Lage = PE(5)
                            If Val(PE(3)) = 21 Then EDMail.Massnahmen = PE(5)
                            If Val(PE(3)) = 22 Then EDMail.AdrEigentuemer = PE(5)
                            If Val(PE(3)) = 23 Then EDMail.AdrGeschaedigter = PE(5)
                            If Val(PE(3)) = 24 Then EDMail.AdrKostentraeger = PE(5)
                            If Val(PE(3)) = 25 Then EDMail.Entfernung = PE(5)
                            If Val(PE(3)) = 26 Then EDMail.KfzKostentraeger = PE(5)
                            If Val(PE(3)) = 27 Then EDMail.Alarmschleifen = PE(5)
                            If Val(PE(3)) = 28 And PE(5).Contains(Delimiter2) Then
                                Dim EXTD As String() = PE(5).Split(Delimiter2)
                                If UBound(EXTD) = 1 Then
                                    ' Needs exactly two Delimiter2 parts: a numeric flag, then the
                                    ' related entries as text.
                                    EDMail.IsTELEinsatz = Val(EXTD(0))
                                    EDMail.TELeinsaetze = EXTD(1).Trim
                                End If
                            End If
                            If Val(PE(3)) = 29 And PE(5).Contains(Delimiter2) Then
                                Dim EXTD As String() = PE(5).Split(Delimiter2)
                                If UBound(EXTD) = 1 Then
                                    EDMail.IsTELSubEinsatz = Val(EXTD(0))
                                    EDMail.TELSubPrio = EXTD(1).Trim
                                End If
                            End If

                            ' Record types 30 to 35 map in order to Abschnitte indexes 0 to 5.
                            If Val(PE(3)) = 30 Then EDMail.Abschnitte(0) = PE(5)
                            If Val(PE(3)) = 31 Then EDMail.Abschnitte(1) = PE(5)
                            If Val(PE(3)) = 32 Then EDMail.Abschnitte(2) = PE(5)
                            If Val(PE(3)) = 33 Then EDMail.Abschnitte(3) = PE(5)
                            If Val(PE(3)) = 34 Then EDMail.Abschnitte(4) = PE(5)
                            If Val(PE(3)) = 35 Then EDMail.Abschnitte(5) = PE(5)
                            ' Field 4 is passed as the action, so "-" removes the named entry and
                            ' any other value adds or replaces it.
                            If Val(PE(3)) = 42 Then Call EinheitenUpdate(EDMail, PE(5), PE(4))
                            If Val(PE(3)) = 43 Then Call PersonalUpdate(EDMail, PE(5), PE(4))
                            If Val(PE(3)) = 44 Then Call MaterialUpdate(EDMail, PE(5), PE(4))

                            ' A "-" action stores the key built from fields 1, 2 and 5 as a
                            ' deletion. Otherwise the key is only stored as new when the
                            ' EDokuClass default indexer returns a negative value for it.
                            If Val(PE(3)) = 51 Then
                                If PE(4) = "-" Then
                                    EDMail.MeldungLoeschen = PE(1) & Delimiter2 & PE(2) & Delimiter2 & PE(5)
                                Else
                                    Dim value = EDMail(PE(1) & Delimiter2 & PE(2) & Delimiter2 & PE(5))
                                    If value < 0 Then
                                        Dim NEW2 As String() = PE(5).Split(Delimiter2)
                                        EDMail.MeldungNeu = PE(1) & Delimiter2 & PE(2) & Delimiter2 & PE(5)
                                    End If
                                End If
                            End If


                            If Val(PE(3)) = 101 Then EDMail.SoSiFahrt = Val(PE(5))
                            If Val(PE(3)) = 102 Then EDMail.Wetter = PE(5)
                            If Val(PE(3)) = 103 Then
                                ' Only used when the value contains Delimiter2; the first part is
                                ' the caller's name and the second the phone number.
                                If PE(5).Contains(Delimiter2) Then
                                    Dim NEW2 As String() = PE(5).Split(Delimiter2)
                                    EDMail.MeldenderName = NEW2(0).Trim
                                    EDMail.MeldenderTelefon = NEW2(1).Trim
                                End If
                            End If

                        End If
                    Next

                    ' A plain subject gets " Nr. <EinsatzNr>" (only when set) and "
                    ' (<StichwortText>)" appended. A subject starting with "$" is a template: the
                    ' "$" is removed and the tokens are replaced. For example, "$Alarm $ENR$
                    ' $ORT$" with number 17 and place Nordheim becomes "Alarm 17 Nordheim".
                    If Not MailSubj.StartsWith("$") Then
                        If EDMail.EinsatzNr <> "" Then MailSubj &= " Nr. " & EDMail.EinsatzNr
                        MailSubj &= " (" & EDMail.StichwortText & ")"
                    Else
                        MailSubj = MailSubj.Substring(1).Replace("$ENR$", EDMail.EinsatzNr).Replace("$STW$", EDMail.StichwortText).Replace("$ORT$", EDMail.Ort).Replace("$STR$", EDMail.Strasse).Replace("$HNR$", EDMail.Hausnummer).Replace("$TXT$", EDMail.Text)
                    End If
                    Dim MailBody As String = MailBodyFromEinsatz(EDMail, MailOpt)

                    ' ** -- e-Mail zusammenstellen and absenden ** --
                    Dim SmtpMail As New SmtpClient(SMTPServer, SMTPPort)
                    AddHandler SmtpMail.SendCompleted, AddressOf SMTP_SendCompleted
                    If SMTPUser <> "" Then SmtpMail.Credentials = New System.Net.NetworkCredential(SMTPUser, SMTPPass)
                    SmtpMail.EnableSsl = SMTPssl
                    SmtpMail.Timeout = 10000
                    ' The constructor needs a recipient; the Clear calls below remove it so only
                    ' addresses from MailTo are used.
                    Dim message As New MailMessage(SMTPFrom, "donotreply@alarm-mailer.example", MailSubj, MailBody)
                    message.To.Clear()
                    message.Bcc.Clear()
                    message.CC.Clear()
                    MailTo &= ","
                    Dim mailadr() As String = Split(MailTo, ",")
                    For i = LBound(mailadr) To UBound(mailadr)
                        mailadr(i) = mailadr(i).Trim
                        If mailadr(i).Contains("@") Then
                            If mailadr(i).StartsWith("(") And mailadr(i).EndsWith(")") Then
                                mailadr(i) = mailadr(i).TrimStart("(").TrimEnd(")")
                                message.CC.Add(mailadr(i))
                            ElseIf mailadr(i).StartsWith("[") And mailadr(i).EndsWith("]") Then
                                mailadr(i) = mailadr(i).TrimStart("[").TrimEnd("]")
                                message.Bcc.Add(mailadr(i))
                            Else
                                message.To.Add(mailadr(i))
                            End If
                        End If
                    Next


                    ' A new GUID gives each message its own Message-Id header.
                    message.Headers.Add("Message-Id", String.Format("<{0}@{1}>", Guid.NewGuid().ToString(), "alarm-mailer.example"))

                    Dim userState As String = "dravaZa Mail"
                    ' SendAsync returns at once. Delivery errors reach SMTP_SendCompleted, not the
                    ' Catch below, and that handler disposes the client. The user state text
                    ' appears in its log lines.
                    SmtpMail.SendAsync(message, userState)

                Catch ex As Exception
                    Call ErrLogWrite("SendeEinsatzMail:" & ex.ToString)
                End Try

            End If
        End If
    End Sub

    ''' <summary>
    ''' Writes a log line only for cancellation or an error; a successful send leaves no trace. The
    ''' server shown is host:port of the client that sent the message.
    ''' </summary>
    Private Sub SMTP_SendCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
        Dim smtp As SmtpClient = sender
        Dim Status As String = e.UserState.ToString
        Dim Server As String = smtp.Host & ":" & smtp.Port.ToString

        If e.Cancelled Then
            ErrLogWrite("SendeEinsatzMailCompleted: " & Server & " CANCELLED:" & Status)
        End If
        If e.Error IsNot Nothing Then
            ErrLogWrite("SendeEinsatzMailCompleted" & Server & "-" & Status & ":" & e.Error.ToString)
        End If
        smtp.Dispose()
    End Sub

#End Region


    ' -------------------------------
    ' *** Auftragsdatensatz prüfen ***
    ' -------------------------------


#Region "Materialfunktionen"

#Region "Einheiten Materialfunktion"
    ''' <summary>
    ''' The key is the first Delimiter2 part of S. The loop remembers the first empty slot but keeps
    ''' going until a slot with the same key is found, so a later match still wins over an earlier
    ''' gap. Example: with slots [RTW…, Nothing, HLF…], "HLF…" replaces index 2 and "DLK…" fills
    ''' index 1. If there is no match and no free slot, the call changes nothing.
    ''' </summary>
    Public Sub EinheitenUpdate(ByRef EDAkt As EDokuClass, ByVal S As String, Optional Action As String = "+")

        Dim EINHTR As Integer = -1
        Dim EINFRTR As Integer = -1
        Dim EINHName As String = GetElem(S, 0, Delimiter2)
        For i = LBound(EDAkt.Einheiten) To UBound(EDAkt.Einheiten)
            If GetElem(EDAkt.Einheiten(i), 0, Delimiter2) = EINHName Then
                EINHTR = i
                Exit For
            ElseIf EDAkt.Einheiten(i) Is Nothing And EINFRTR < 0 Then
                EINFRTR = i
            End If
        Next

        ' Without a match, the first empty slot is used for the new entry.
        If EINHTR < 0 And EINFRTR >= 0 Then EINHTR = EINFRTR
        If EINHTR >= 0 Then
            ' "-" empties the slot, so the next add can reuse it. Any other action replaces the
            ' whole stored entry with the trimmed S.
            If Action = "-" Then
                EDAkt.Einheiten(EINHTR) = Nothing
            Else
                EDAkt.Einheiten(EINHTR) = S.Trim
            End If
        End If

    End Sub
#End Region

#Region "Personal Materialfunktion"
    ''' <summary>
    ''' Uses the same find-or-first-free-slot rule as EinheitenUpdate, applied to Personal, but
    ''' returns at once for blank input.
    ''' </summary>
    Public Sub PersonalUpdate(ByRef EDAkt As EDokuClass, ByVal S As String, Optional Action As String = "+")
        If S.Trim = "" Then Exit Sub

        Dim PERSTR As Integer = -1
        Dim PERFRTR As Integer = -1
        Dim EPersName As String = GetElem(S, 0, Delimiter2)
        For i = LBound(EDAkt.Personal) To UBound(EDAkt.Personal)
            If GetElem(EDAkt.Personal(i), 0, Delimiter2) = EPersName Then
                PERSTR = i
                Exit For
            ElseIf EDAkt.Personal(i) Is Nothing AndAlso PERFRTR < 0 Then
                PERFRTR = i
            End If
        Next
        ' Without a matching name, the first empty slot takes the new person; with a full array,
        ' the entry is dropped.
        If PERSTR < 0 And PERFRTR >= 0 Then PERSTR = PERFRTR
        If PERSTR >= 0 Then
            If Action = "-" Then
                EDAkt.Personal(PERSTR) = Nothing
            Else
                EDAkt.Personal(PERSTR) = S.Trim
            End If
        End If
    End Sub
#End Region

#Region "Material Materialfunktion"
    ''' <summary>
    ''' Uses the same find-or-first-free-slot rule, applied to Material, and also ignores blank
    ''' input.
    ''' </summary>
    Public Sub MaterialUpdate(ByRef EDAkt As EDokuClass, ByVal S As String, Optional Action As String = "+")
        If S.Trim = "" Then Exit Sub

        Dim matstr As Integer = -1
        Dim matfrstr As Integer = -1
        Dim matName As String = GetElem(S, 0, Delimiter2)
        For i = LBound(EDAkt.Material) To UBound(EDAkt.Material)
            If GetElem(EDAkt.Material(i), 0, Delimiter2) = matName Then
                matstr = i
                Exit For
            ElseIf EDAkt.Material(i) Is Nothing AndAlso matfrstr < 0 Then
                matfrstr = i
            End If
        Next
        ' Without a matching name, the first empty slot takes the new item; with a full array,
        ' nothing is stored.
        If matstr < 0 And matfrstr >= 0 Then matstr = matfrstr
        If matstr >= 0 Then
            If Action = "-" Then
                EDAkt.Material(matstr) = Nothing
            Else
                EDAkt.Material(matstr) = S.Trim
            End If
        End If

    End Sub
#End Region

#End Region

End Class
