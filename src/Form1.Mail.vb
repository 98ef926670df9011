Partial Public Class Form1

    ''' <summary>
    ''' Plain-text body of an incident report: the fields SendeEinsatzMail filled in and, per
    ''' flag of MailOpt, the units, personnel and undeleted messages of the stored records and the
    ''' reporter.
    ''' </summary>
    Friend Function MailBodyFromEinsatz(ByVal EDMail As EDokuClass, ByVal MailOpt As MailOptionen) As String
        ' The body is built in this order: header fields, then the reporter, then the unit,
        ' personnel and message sections.
        Dim Body As New System.Text.StringBuilder
        If EDMail.EinsatzNr <> "" Then Body.AppendLine("Einsatz-Nr.: " & EDMail.EinsatzNr)
        Body.AppendLine("Stichwort: " & EDMail.StichwortText)
        Body.AppendLine("Ort: " & EDMail.Ort)
        Body.AppendLine("Straße: " & (EDMail.Strasse & " " & EDMail.Hausnummer).Trim)
        If EDMail.Text <> "" Then Body.AppendLine("Info: " & EDMail.Text)
        Body.AppendLine("Beginn: " & EDMail.ZeitBeginn.ToString("dd.MM.yy HH:mm"))
        ' The end time is printed only when it is later than the begin time, so an end equal to or
        ' before it is left out.
        If EDMail.ZeitEnde > EDMail.ZeitBeginn Then Body.AppendLine("Ende: " & EDMail.ZeitEnde.ToString("dd.MM.yy HH:mm"))
        ' The reporter line needs the NamenAdr flag and at least one non-blank name or phone part.
        If (MailOpt And MailOptionen.NamenAdr) <> 0 AndAlso (EDMail.MeldenderName & EDMail.MeldenderTelefon).Trim <> "" Then
            Body.AppendLine("Meldender: " & (EDMail.MeldenderName & " " & EDMail.MeldenderTelefon).Trim)
        End If

        ' The sections are gathered separately so that each heading appears only when it has at
        ' least one line.
        Dim Einheiten As New System.Text.StringBuilder, Personal As New System.Text.StringBuilder, Meldungen As New System.Text.StringBuilder
        Dim Nr As Integer = PaketNr(EDMail.EID)
        For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
            Dim Zeile As String = Paket(Nr, i)
            If Zeile Is Nothing OrElse Zeile = "" Then Continue For
            Dim PE() As String = Split(Zeile, Delimiter)
            ' Rows with fewer than six parts are skipped here rather than throwing. Rows whose
            ' action is "-" are skipped as well.
            If UBound(PE) < 5 OrElse PE(4) = "-" Then Continue For
            If PE(3) = "42" And (MailOpt And MailOptionen.Einheiten) <> 0 Then
                Dim E As EinheitWSclass = PaketZeileToEinheitWS(Zeile)
                Einheiten.AppendLine("  " & (E.Name & " " & E.Info).Trim)
            End If
            If PE(3) = "43" And (MailOpt And MailOptionen.Personal) <> 0 Then
                Dim P As PersonalWSclass = PaketZeileToPersonalWS(Zeile)
                Personal.AppendLine("  " & P.Name & " (" & P.Einheit & If(P.Funktion <> "", ", " & P.Funktion, "") & ")")
            End If
            ' A message is left out when EDMail.Meldungen holds its key of PE(1), PE(2) and PE(5),
            ' joined by Delimiter2, with a leading "-".
            If PE(3) = "51" And (MailOpt And MailOptionen.Meldungen) <> 0 AndAlso Array.IndexOf(EDMail.Meldungen, "-" & PE(1) & Delimiter2 & PE(2) & Delimiter2 & PE(5)) < 0 Then
                Dim M As MeldungWSclass = PaketZeileToMeldungWS(Zeile)
                Meldungen.AppendLine("  " & PE(1) & " " & M.Sender & " > " & M.Empfaenger & ": " & M.Text)
            End If
        Next
        ' Each heading is preceded by a blank line, which separates it from the block above.
        If Einheiten.Length > 0 Then Body.AppendLine().AppendLine("Einheiten:").Append(Einheiten)
        If Personal.Length > 0 Then Body.AppendLine().AppendLine("Personal:").Append(Personal)
        If Meldungen.Length > 0 Then Body.AppendLine().AppendLine("Meldungen:").Append(Meldungen)
        Return Body.ToString
    End Function

End Class
