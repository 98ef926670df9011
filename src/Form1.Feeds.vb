Imports System.Globalization
Imports System.Web.Script.Serialization

Partial Public Class Form1

#Region "FeuerSoftware"
    ''' <summary>
    ''' Fetches the operations; wbCompletedURL hands the reply to ProcFSResult.
    ''' </summary>
    Private Sub GetFeuerSoftwareEinsatz()
        FeuerSoftwareCheckTS = Now
        GetURLAsyncFS("https://connectapi.feuersoftware.com/interfaces/public/operation", FeuerSoftwareKey)
    End Sub

    ''' <summary>
    ''' Each operation becomes an incident through the Divera incident path, with the groups of
    ''' the polled feeds. One numbered with an EID of this server was posted by it: skipped.
    ''' </summary>
    Private Sub ProcFSResult(ByVal S As String)
        Try
            If Not S.TrimStart.StartsWith("[") Then S = "[" & S & "]"
            For Each Op As FS_Einsatz In New JavaScriptSerializer().Deserialize(Of FS_Einsatz())(S)
                If Op.Number <> "" AndAlso EListe(EListeNr(Op.Number)) IsNot Nothing Then Continue For
                Dim E As New Divera_EinsatzV2 With {.id = Op.Id, .title = Op.Keyword, .text = Op.Facts, .foreign_id = Op.Number}
                If Op.Address IsNot Nothing Then
                    E.address = (Op.Address.Street & " " & Op.Address.HouseNumber).Trim & ", " & Op.Address.City
                    E.lat = Op.Address.Lat
                    E.lng = Op.Address.Lng
                End If
                Dim Start As DateTime
                If DateTime.TryParse(Op.Start, CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal, Start) Then
                    E.ts_create = CInt(Start.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
                End If
                ProcDiveraEinsatz(E, eDokuXMLFileGrPri, eDokuXMLFileGrRW, eDokuXMLFileGrRO)
            Next
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
        Catch ex As Exception
            ErrLogWrite("ProcFSResult: " & ex.ToString & "=>" & S)
        End Try
    End Sub
#End Region

#Region "eMonitor Einsatz"
    ''' <summary>
    ''' One &lt;Einsatz&gt; of the eMonitor reply, read with the tags of the XML import, becomes an
    ''' incident of the eMonitor's groups; its vehicles are added as unit records.
    ''' </summary>
    Private Sub ProcXMLeMonitorEinsatz(ByVal XEinsatz As String, ByVal EMoniIndex As Integer)
        Try
            Dim Referenz As String = XtractFirstLeer(XEinsatz, "<Referenz>", "</Referenz>").Trim
            Dim Ort As String = XtractFirstLeer(XEinsatz, "<Ort>", "</Ort>").Trim
            Dim Strasse As String = (XtractFirstLeer(XEinsatz, "<Strasse>", "</Strasse>") & " " & XtractFirstLeer(XEinsatz, "<Hausnummer>", "</Hausnummer>")).Trim
            Dim Stichwort As String = XtractFirstLeer(XEinsatz, "<Stichwort>", "</Stichwort>").Trim
            ' A reference that is not a whole number gets an id of its own; without one the id is made
            ' of place, street and keyword, as ProcXML does.
            If Not IsNumber(Referenz) Then Referenz = Math.Abs(Referenz.GetHashCode).ToString
            If Val(Referenz) <= 0 Then Referenz = Math.Abs((Ort & "/" & Strasse & "/" & Stichwort).GetHashCode).ToString
            Dim E As New Divera_EinsatzV2 With {.id = CInt(Val(Referenz) Mod Integer.MaxValue), .title = Stichwort, .address = Strasse & ", " & Ort,
                .text = XtractFirstLeer(XEinsatz, "<Zusatzinformationen>", "</Zusatzinformationen>").Trim}
            Dim Meldender As String = (XtractFirstLeer(XEinsatz, "<Meldender>", "</Meldender>") & " " & XtractFirstLeer(XEinsatz, "<Telefon>", "</Telefon>")).Trim
            If Meldender <> "" Then E.text = (E.text & " / Meldender: " & Meldender).TrimStart(" "c, "/"c)
            Dim WGS() As String = Split(XtractFirstLeer(XEinsatz, "<WGS>#", "#</WGS>"), "#")
            If UBound(WGS) >= 1 Then
                E.lng = Val(WGS(0).Replace(",", "."))
                E.lat = Val(WGS(1).Replace(",", "."))
            End If
            Dim Zeit As String = (XtractFirstLeer(XEinsatz, "<Datum>", "</Datum>") & " " & XtractFirstLeer(XEinsatz, "<Zeit>", "</Zeit>")).Trim
            If Zeit = "" Then Zeit = XtractFirstLeer(XEinsatz, "<Alarmzeit>", "</Alarmzeit>").Trim
            Dim Start As DateTime
            If DateTime.TryParse(Zeit, New CultureInfo("de-DE"), DateTimeStyles.AssumeLocal, Start) Then
                E.ts_create = CInt(Start.ToUniversalTime.Subtract(New DateTime(1970, 1, 1)).TotalSeconds)
            End If
            ProcDiveraEinsatz(E, eMonitorGrPri(EMoniIndex), eMonitorGrRW(EMoniIndex), eMonitorGrRO(EMoniIndex))

            Dim EID As String = EIDRefGet(E.id.ToString)
            For Each XEM As String In XtractXMLall(XEinsatz, "<Einsatzmittel>", "</Einsatzmittel>")
                Dim Pstr As String = ProcXMLeMonitorEinsatzEM(XEM, EID)
                If Pstr <> "" Then
                    LogWrite(Pstr, "")
                    Pstr &= vbNewLine
                    s.SendToAllClients(Pstr, EinsatzGruppen(EID), edServerKey, 42, 0, "xxx")
                    If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then MasterCl.SendData(Encrypt(Pstr, MasterServerKey))
                End If
            Next
            If EinsatzExportFile <> "" Then eMonitorEinsatzExportToFile(XEinsatz)
        Catch ex As Exception
            ErrLogWrite("ProcXMLeMonitorEinsatz: " & ex.ToString)
        End Try
    End Sub
#End Region

End Class
