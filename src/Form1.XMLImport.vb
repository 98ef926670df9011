' Turns one incoming alarm message, given as tagged text, into the current mission record
' EinsatzAkt and passes it on. ProcXML scans the text line by line with XtractXML, fills
' EinsatzAkt, converts or copies the coordinates, and builds a short summary in Text. On every
' call the record can be sent encrypted to the sAAF clients. The numbered data lines for ProcData
' and LogWrite, the master-client send and AktionenAusfuehren run only when the mission key
' differs from XMLAutoLetzterEinsatz. EinsatzAkt and XMLAutoLetzterEinsatz are kept on the form
' across calls.
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Acts only if E contains "&lt;Einsatz&gt;"; any other text is ignored. dSource is stored as
    ''' EinsatzAkt.Quelle and defaults to "ftp".
    ''' </summary>
    Private Sub ProcXML(E As String, Optional dSource As String = "ftp")

        Try

            If E.Contains("<Einsatz>") Then 'Einsatz gefunden

                Dim pEinsatzNr As String = ""
                Dim pX_Koord As String = ""
                Dim pY_Koord As String = ""
                Dim pZeit As String = ""
                Dim pDatum As String = ""
                ' The groups start from the eDokuXMLFileGr* values and are replaced by GruppePri,
                ' GruppeRW and GruppeRO tags when the message has them.
                Dim pGrPri As String = eDokuXMLFileGrPri
                Dim pGrRW As String = eDokuXMLFileGrRW
                Dim pGrRO As String = eDokuXMLFileGrRO


                ' An active record is replaced by a new EinsatzClass instance; otherwise the
                ' existing object is reused and only the fields set below are cleared, so fields
                ' such as Bemerkung, PLZ or StichwortID keep what that object already held.
                If EinsatzAkt.Aktiv = 1 Then
                    EinsatzAkt = New EinsatzClass
                    EinsatzAkt.Aktiv = 1
                End If
                EinsatzAkt.Strasse = ""
                EinsatzAkt.Ort = ""
                EinsatzAkt.Objekt = ""
                EinsatzAkt.StrasseNummer = ""
                EinsatzAkt.MeldenderName = ""
                EinsatzAkt.MeldenderTel = ""
                EinsatzAkt.ZusatzInfo = ""
                EinsatzAkt.ZielN = 0.0
                EinsatzAkt.ZielE = 0.0
                EinsatzAkt.ZielPrecision = 0
                EinsatzAkt.Betroffene = ""
                EinsatzAkt.Text = ""
                EinsatzAkt.ObjektInfo1 = ""
                EinsatzAkt.ObjektInfo2 = ""

                ' Zeit starts as the processing time and is replaced only when both Datum and Zeit
                ' tags are found.
                EinsatzAkt.Zeit = Now()
                EinsatzAkt.Aktiv = 1
                EinsatzAkt.Quelle = dSource

                ' A line ending in "=" plus CR LF is joined to the next line, as with
                ' quoted-printable soft breaks, and the text is then split into CR LF lines, so
                ' tags are searched one line at a time.
                Dim r As String() = Split(E.Replace("=" & Chr(13) & Chr(10), ""), Chr(13) & Chr(10))

                ' Every line is tested against every tag, so a line with several tags fills
                ' several fields, and a tag that appears on several lines keeps the value from the
                ' last one.
                For ai = LBound(r) To UBound(r)

                    If r(ai).Contains("<GruppePri>") Then
                        pGrPri = XtractXML(r(ai), "<GruppePri>", "</GruppePri>")
                    End If

                    If r(ai).Contains("<GruppeRW>") Then
                        pGrRW = XtractXML(r(ai), "<GruppeRW>", "</GruppeRW>")
                    End If

                    If r(ai).Contains("<GruppeRO>") Then
                        pGrRO = XtractXML(r(ai), "<GruppeRO>", "</GruppeRO>")
                    End If

                    If r(ai).Contains("<GK_X>") Then 'Koordinaten 
                        pX_Koord = XtractXML(r(ai), "<GK_X>", "</GK_X>")
                    End If

                    If r(ai).Contains("<GK_Y>") Then 'Koordinaten 
                        pY_Koord = XtractXML(r(ai), "<GK_Y>", "</GK_Y>")
                    End If

                    If r(ai).Contains("<WGS>") Then 'Koordinaten WGS

                        ' The payload is expected as #east#north#. For example
                        ' "<WGS>#8,5#47,3#</WGS>" yields "8,5#47,3", giving ZielE = 8.5 and ZielN
                        ' = 47.3. Commas become dots because Val only reads a dot as the decimal
                        ' separator, and a payload without "#" is ignored.
                        Dim cWGS As String = XtractXML(r(ai), "<WGS>#", "#</WGS>")
                        If cWGS.Contains("#") Then

                            Dim t As String() = Split(cWGS, "#")
                            EinsatzAkt.ZielE = Val(t(0).Replace(",", "."))
                            EinsatzAkt.ZielN = Val(t(1).Replace(",", "."))
                            EinsatzAkt.ZielPrecision = 1

                        End If

                    End If

                    If r(ai).Contains("<Ort>") Then 'Alarmzeilen lesen
                        EinsatzAkt.StadtGemeinde = XtractXML(r(ai), "<Ort>", "</Ort>")
                    End If

                    If r(ai).Contains("<Ortsteil>") Then 'Alarmzeilen lesen
                        EinsatzAkt.Ort = XtractXML(r(ai), "<Ortsteil>", "</Ortsteil>")
                    End If

                    If r(ai).Contains("<Strasse>") Then 'Alarmzeilen lesen
                        EinsatzAkt.Strasse = XtractXML(r(ai), "<Strasse>", "</Strasse>")
                    End If

                    If r(ai).Contains("<postalCode>") Then 'Alarmzeilen lesen
                        EinsatzAkt.PLZ = XtractXML(r(ai), "<postalCode>", "</postalCode>")
                    End If


                    ' Unlike the other tests, this one matches the bare word, so any line
                    ' mentioning Hausnummer is passed to XtractXML.
                    If r(ai).Contains("Hausnummer") Then 'Alarmzeilen lesen
                        EinsatzAkt.Hausnummer = XtractXML(r(ai), "<Hausnummer>", "</Hausnummer>")
                    End If


                    If r(ai).Contains("<Objekt>") Then 'Alarmzeilen lesen
                        EinsatzAkt.Objekt = XtractXML(r(ai), "<Objekt>", "</Objekt>").Trim
                    End If

                    If r(ai).Contains("<Zusatzinformationen>") Then 'Alarmzeilen lesen
                        EinsatzAkt.ZusatzInfo = XtractXML(r(ai), "<Zusatzinformationen>", "</Zusatzinformationen>").Replace(Chr(13) & Chr(10), "")
                    End If

                    If r(ai).Contains("<Meldender>") Then 'Alarmzeilen lesen
                        EinsatzAkt.MeldenderName = XtractXML(r(ai), "<Meldender>", "</Meldender>").Trim
                    End If

                    If r(ai).Contains("<Telefon>") Then 'Alarmzeilen lesen
                        EinsatzAkt.MeldenderTel = XtractXML(r(ai), "<Telefon>", "</Telefon>")
                    End If

                    If r(ai).Contains("<Bemerkung>") Then 'Alarmzeilen lesen
                        EinsatzAkt.Bemerkung = XtractXML(r(ai), "<Bemerkung>", "</Bemerkung>").Replace(Chr(13) & Chr(10), "")
                    End If

                    If r(ai).Contains("<Stichwort>") Then 'Alarmzeilen lesen
                        EinsatzAkt.StichwortID = XtractXML(r(ai), "<Stichwort>", "</Stichwort>").Trim
                    End If


                    If r(ai).Contains("<Einsatzart>") Then 'Alarmzeilen lesen
                        EinsatzAkt.StichwortText = XtractXML(r(ai), "<Einsatzart>", "</Einsatzart>").Trim
                    End If


                    If r(ai).Contains("<Zeit>") Then 'Uhrzeit
                        pZeit = XtractXML(r(ai), "<Zeit>", "</Zeit>")
                    End If

                    If r(ai).Contains("<Datum>") Then 'Datum
                        pDatum = XtractXML(r(ai), "<Datum>", "</Datum>")
                    End If

                    If r(ai).Contains("<Referenz>") Then 'Referenz
                        pEinsatzNr = XtractXML(r(ai), "<Referenz>", "</Referenz>")
                    End If

                    ' Betroffene is the LN-Name value, with ", " and the first name appended only
                    ' when an LN-Vorname tag on the same line is non-blank, e.g. "Name, Vorname".
                    If r(ai).Contains("<LN-Name>") Then 'Personen am Einsatz
                        EinsatzAkt.Betroffene = XtractXML(r(ai), "<LN-Name>", "</LN-Name>")

                        If r(ai).Contains("<LN-Vorname>") Then 'Vorname
                            Dim Vorname As String = XtractXML(r(ai), "<LN-Vorname>", "</LN-Vorname>").Trim
                            If Vorname <> "" Then
                                EinsatzAkt.Betroffene &= ", " & Vorname
                            End If
                        End If

                    End If

                    ' Only lines carrying both Alarmzeit and Codierung are read. The code up to
                    ' its first space becomes ASKennung when the whole code contains FME, SIR or
                    ' DME, e.g. "12345 FME" gives "12345".
                    If r(ai).Contains("<Alarmzeit>") And r(ai).Contains("<Codierung>") Then 'Alarmcode

                        Dim tCode As String = XtractXML(r(ai), "<Codierung>", "</Codierung>")

                        Dim tCode2 As String = tCode
                        If tCode.Contains(" ") Then
                            tCode2 = tCode.Split(" "c)(0)
                        End If

                        If tCode.Contains("FME") Or tCode.Contains("SIR") Then
                            EinsatzAkt.ASKennung = tCode2
                        End If
                        If tCode.Contains("DME") Then
                            EinsatzAkt.ASKennung = tCode2
                        End If

                    End If

                Next

                'include Zusatzinfo outside <Einsatz> tag:
                If EinsatzAkt.ZusatzInfo = "" Then
                    ' Runs only when the line scan left ZusatzInfo empty; it searches the unsplit
                    ' message E, removes CR LF pairs from the result and trims it.
                    If E.Contains("<Zusatzinformationen>") Then
                        EinsatzAkt.ZusatzInfo = XtractXML(E, "<Zusatzinformationen>", "</Zusatzinformationen>").Replace(Chr(13) & Chr(10), "").Trim
                    End If
                End If

                ' The same fallback for Bemerkung, taken only when Bemerkung is still empty at
                ' this point.
                If EinsatzAkt.Bemerkung = "" Then
                    If E.Contains("<Bemerkung>") Then
                        EinsatzAkt.Bemerkung = XtractXML(E, "<Bemerkung>", "</Bemerkung>").Replace(Chr(13) & Chr(10), "").Trim
                    End If
                End If


                ' Both GK_X and GK_Y must be present. Values with X > 15 and Y > 60 are converted
                ' as Gauss-Krüger; smaller values within degree ranges are used directly.
                If pX_Koord <> "" And pY_Koord <> "" Then 'Koordinaten vorhanden
                    Dim X As Double = Val(pX_Koord.Replace(",", "."))
                    Dim Y As Double = Val(pY_Koord.Replace(",", "."))
                    Dim xx As Double : Dim yy As Double : Dim wgsX As Double : Dim wgsY As Double

                    ' For example X = 3500000 and Y = 5400000 take this branch: Gauss-Krüger to
                    ' geographic, then a Helmert transformation whose results become ZielE (wgsX)
                    ' and ZielN (wgsY).
                    If X > 15 And Y > 60 Then
                        'WGS umrechnen
                        Call GKclass.gauss_krueger_nach_geographisch(Y, X, xx, yy)
                        Call GKclass.HelmertTransformation(yy, xx, wgsX, wgsY)

                        ' The result is kept only when east > 1 and north > 20. It overwrites a
                        ' value taken from a WGS tag, since ZielPrecision can only be 0 or 1 here.
                        If wgsX > 1 And wgsY > 20 Then 'nur wenn LKS ok 
                            If EinsatzAkt.ZielPrecision < 2 Then
                                EinsatzAkt.ZielN = wgsY
                                EinsatzAkt.ZielE = wgsX
                                EinsatzAkt.ZielPrecision = 1
                                If Not pX_Koord.Contains(",00") And Not pY_Koord.Contains(",00") Then 'nur exakte Punkte Ziel übernehmen

                                End If
                            End If
                        End If

                    Else
                        ' Values already in degrees (0 < X < 15, 30 < Y < 60), e.g. X = 8.5 and Y
                        ' = 47.3, are used as east and north with ZielPrecision 2, but only if no
                        ' WGS tag has set ZielN.
                        If X > 0 And X < 15 And Y > 30 And Y < 60 And EinsatzAkt.ZielN = 0 Then
                            EinsatzAkt.ZielE = X
                            EinsatzAkt.ZielN = Y
                            EinsatzAkt.ZielPrecision = 2
                        End If
                    End If

                End If

                ' Date.Parse follows the current culture. A pair that cannot be parsed falls back
                ' to the processing time, and a missing tag leaves the Now() set above.
                If pZeit <> "" And pDatum <> "" Then 'Datum/Zeit
                    Try
                        EinsatzAkt.Zeit = Date.Parse(pDatum & " " & pZeit)
                    Catch ex As Exception
                        EinsatzAkt.Zeit = Now()
                    End Try
                End If


                ' Ortsteil is preferred for Ort, and the Ort tag (StadtGemeinde) fills it only
                ' when Ortsteil was empty.
                If EinsatzAkt.Ort = "" And EinsatzAkt.StadtGemeinde <> "" Then
                    EinsatzAkt.Ort = EinsatzAkt.StadtGemeinde
                End If

                ' Strasse and Hausnummer are joined with a space, e.g. "Hauptstraße 5"; an empty
                ' Hausnummer leaves a trailing space.
                If EinsatzAkt.Strasse <> "" Then
                    EinsatzAkt.StrasseNummer = EinsatzAkt.Strasse & " " & EinsatzAkt.Hausnummer
                End If

                ' Text is built as Objekt / ZusatzInfo / Betroffene / Bemerkung, skipping empty
                ' parts. ZusatzInfo joins only when it is under 80 characters, and Bemerkung only
                ' when Text would stay under 90 characters.
                If EinsatzAkt.Objekt <> "" Then
                    EinsatzAkt.Text &= EinsatzAkt.Objekt & " / "
                End If
                If EinsatzAkt.ZusatzInfo <> "" AndAlso EinsatzAkt.ZusatzInfo.Length < 80 Then
                    EinsatzAkt.Text &= EinsatzAkt.ZusatzInfo & " / "
                End If
                If EinsatzAkt.Betroffene <> "" Then
                    EinsatzAkt.Text &= EinsatzAkt.Betroffene & " / "
                End If
                If EinsatzAkt.Bemerkung <> "" And EinsatzAkt.Bemerkung.Length + EinsatzAkt.Text.Length < 90 Then
                    EinsatzAkt.Text &= EinsatzAkt.Bemerkung
                End If


                ' Removes the separator left by the last part: "Schule / " trims to "Schule /" and
                ' then to "Schule". A leading slash is dropped only when Text is longer than two
                ' characters.
                EinsatzAkt.Text = EinsatzAkt.Text.Trim
                If EinsatzAkt.Text.EndsWith("/") Then EinsatzAkt.Text = EinsatzAkt.Text.Substring(0, Len(EinsatzAkt.Text) - 1).Trim
                If EinsatzAkt.Text.StartsWith("/") And EinsatzAkt.Text.Length > 2 Then EinsatzAkt.Text = EinsatzAkt.Text.Substring(1, Len(EinsatzAkt.Text) - 1).Trim

                'Aktuellen Einsatz senden
                If EinsatzAkt.Aktiv = 1 And sAAF.ClientCount > 0 And AAFanALLE > 0 Then
                    ' Happens on every call, repeats included, before the duplicate check. The
                    ' record is serialized with EinsatzClass2String, ended with CR LF and
                    ' encrypted with AAFServerKey. It is sent only when sAAF has clients and
                    ' AAFanALLE is positive.
                    sAAF.SendToAllClients(Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & Chr(13) & Chr(10), AAFServerKey))
                End If


                ' Without a Referenz tag the key is built as Ort/StrasseNummer/StichwortID, so
                ' messages with the same place and keyword count as one mission.
                If pEinsatzNr = "" Then pEinsatzNr = EinsatzAkt.Ort & "/" & EinsatzAkt.StrasseNummer & "/" & EinsatzAkt.StichwortID

                ' Only the last key is remembered, so only a direct repeat of the previous mission
                ' is skipped; alternating missions are each treated as new.
                If XMLAutoLetzterEinsatz <> pEinsatzNr Then 'neuer Einsatz

                    ' The identifier is the mission time as 14 digits (yyyyMMddHHmmss) followed by
                    ' EigeneID, and it prefixes every data line below.
                    Dim dateiname As String = EinsatzAkt.Zeit.ToString("yyyyMMddHHmmss") & EigeneID

                    ' Keyword text and ID are joined with "*" when both exist, e.g. "Brand" and
                    ' "B2" give "Brand*B2"; otherwise TypeText is whichever one is non-empty, with
                    ' "=" removed from the text.
                    Dim TypeText As String = Trim(EinsatzAkt.StichwortText.Replace("=", ""))
                    If TypeText <> "" And EinsatzAkt.StichwortID.Trim <> "" Then
                        TypeText &= "*" & EinsatzAkt.StichwortID.Trim
                    Else
                        TypeText &= EinsatzAkt.StichwortID.Trim
                    End If

                    Dim Zeile As String = ""

                    ' Each data line is: identifier, time, EigeneID, record code, "+" and payload,
                    ' separated by Delimiter. Code 111 carries the three groups joined by
                    ' Delimiter2, and codes 11 to 15 carry Ort, Strasse, Hausnummer, Text and
                    ' TypeText.
                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "111" & Delimiter & "+" & Delimiter & pGrPri & Delimiter2 & pGrRW & Delimiter2 & pGrRO
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "11" & Delimiter & "+" & Delimiter & EinsatzAkt.Ort 'Ort
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "12" & Delimiter & "+" & Delimiter & EinsatzAkt.Strasse 'Strasse
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "13" & Delimiter & "+" & Delimiter & EinsatzAkt.Hausnummer 'Hausnummer
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "14" & Delimiter & "+" & Delimiter & EinsatzAkt.Text 'Zusatzinfo
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "15" & Delimiter & "+" & Delimiter & TypeText 'Type
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "16" & Delimiter & "+" & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") 'Zeit
                    ' The time line (code 16) is the only one passed to ProcData with False as its
                    ' second argument.
                    ProcData(Zeile, False, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    If EinsatzAkt.ZielN <> 0 Then
                        ' Coordinates are sent as integers in millionths of a degree, followed by
                        ' ZielPrecision. For example, ZielN 47.3 and ZielE 8.5 give 47300000 and
                        ' 8500000. The line is skipped when ZielN is 0.
                        Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "18" & Delimiter & "+" & Delimiter & CInt(EinsatzAkt.ZielN * 1000000).ToString & Delimiter2 & CInt(EinsatzAkt.ZielE * 1000000) & Delimiter2 & EinsatzAkt.ZielPrecision.ToString 'Zieladresse
                        ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                        LogWrite(Zeile)
                    End If


                    ' Code 27 joins AS1Kennung to AS5Kennung with spaces; the ASKennung read from
                    ' Codierung above is not part of this line.
                    Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "27" & Delimiter & "+" & Delimiter & EinsatzAkt.AS1Kennung & " " & EinsatzAkt.AS2Kennung & " " & EinsatzAkt.AS3Kennung & " " & EinsatzAkt.AS4Kennung & " " & EinsatzAkt.AS5Kennung 'Alarmstufe
                    ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                    LogWrite(Zeile)

                    If EinsatzAkt.MeldenderName.Trim <> "" Or EinsatzAkt.MeldenderTel.Trim <> "" Then

                        ' Code 51 lines carry five Delimiter2 fields: kind, "0: Gesamt", "LeitSt",
                        ' "Alle" and the message, here the caller's name and phone.
                        Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & "Info" & Delimiter2 & "0: Gesamt" & Delimiter2 & "LeitSt" & Delimiter2 & "Alle" & Delimiter2 & "Meldender: " & EinsatzAkt.MeldenderName & " " & EinsatzAkt.MeldenderTel & Delimiter2 'Info
                        ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                        LogWrite(Zeile)

                    End If

                    If EinsatzAkt.Bemerkung <> "" Then

                        ' The text is cut into n + 1 pieces of l characters, where n = length \
                        ' 200. For example, 451 characters give n = 2 and l = 150, with pieces
                        ' starting at 300, 150 and 0. The loop sends the last piece first, and
                        ' that piece runs to the end, so the remainder is kept (151 characters).
                        Dim n As Integer = EinsatzAkt.Bemerkung.Length \ 200
                        Dim l As Integer = EinsatzAkt.Bemerkung.Length \ (n + 1)
                        ' The 14 added spaces are trimmed off each piece, and off the field again
                        ' after the loop.
                        EinsatzAkt.Bemerkung &= "              "
                        For i = n To 0 Step -1
                            If i = n Then
                                Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & "Bemerkung" & Delimiter2 & "0: Gesamt" & Delimiter2 & "LeitSt" & Delimiter2 & "Alle" & Delimiter2 & EinsatzAkt.Bemerkung.Substring(i * l).Trim & Delimiter2 'Info
                            Else
                                Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & "Bemerkung" & Delimiter2 & "0: Gesamt" & Delimiter2 & "LeitSt" & Delimiter2 & "Alle" & Delimiter2 & EinsatzAkt.Bemerkung.Substring(i * l, l).Trim & Delimiter2 'Info
                            End If
                            ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                            LogWrite(Zeile)
                        Next

                        EinsatzAkt.Bemerkung = EinsatzAkt.Bemerkung.Trim

                    End If

                    ' ZusatzInfo over 70 characters is also sent as Info lines, cut the same way
                    ' as Bemerkung, so text of 71 to 79 characters appears both here and in Text.
                    If EinsatzAkt.ZusatzInfo.Length > 70 Then

                        Dim n As Integer = EinsatzAkt.ZusatzInfo.Length \ 200
                        Dim l As Integer = EinsatzAkt.ZusatzInfo.Length \ (n + 1)
                        EinsatzAkt.ZusatzInfo &= "              "
                        For i = n To 0 Step -1
                            If i = n Then
                                Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & "Info" & Delimiter2 & "0: Gesamt" & Delimiter2 & "LeitSt" & Delimiter2 & "Alle" & Delimiter2 & EinsatzAkt.ZusatzInfo.Substring(i * l).Trim & Delimiter2 'Info
                            Else
                                Zeile = dateiname & Delimiter & EinsatzAkt.Zeit.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "51" & Delimiter & "+" & Delimiter & "Info" & Delimiter2 & "0: Gesamt" & Delimiter2 & "LeitSt" & Delimiter2 & "Alle" & Delimiter2 & EinsatzAkt.ZusatzInfo.Substring(i * l, l).Trim & Delimiter2 'Info
                            End If
                            ProcData(Zeile, True, pGrPri, pGrRW, pGrRO)
                            LogWrite(Zeile)
                        Next

                        EinsatzAkt.ZusatzInfo = EinsatzAkt.ZusatzInfo.Trim

                    End If

                    ' The key is stored only after all data lines are sent. The master clients
                    ' then get the identifier with the RW and RO groups prefixed by "$", and
                    ' AktionenAusfuehren runs on the finished record.
                    XMLAutoLetzterEinsatz = pEinsatzNr

                    'Einsatz an alle Master-Clients senden
                    Call SendeEinsatzToMasterClients(dateiname, pGrPri, "$" & pGrRW, "$" & pGrRO)

                    'Einsatzaktionen ausführen
                    Call AktionenAusfuehren(EinsatzAkt)

                End If

            End If

        Catch ex As Exception
            ' Any exception ends processing and is only logged. Lines already passed to ProcData
            ' stay sent, and if the failure comes before the key is stored, the same message is
            ' treated as new next time.
            ErrLogWrite("ProcXML:" & ex.ToString)
        End Try

    End Sub

End Class
