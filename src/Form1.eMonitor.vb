' Turns the XML feed, whose error and status texts name LEIS, into vehicle status updates, map
' positions and incident crew records. ProcXMLeMonitor cuts the feed into Einsatz blocks, which go
' to ProcXMLeMonitorEinsatz, and Einsatzmittel blocks from the Uebersicht, which go to
' ProcXMLeMonitorEM. It then writes a one-line status with the time and both counts.
' ProcXMLeMonitorEinsatzEM reads one vehicle block inside an incident. It updates or adds that
' vehicle's "42" record in the shared Paket table under the incident's row, and returns the record
' it wrote.
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Linq
Imports System.Web.Script.Serialization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "eMonitor"
    ''' <summary>
    ''' Processes one full feed text. Any exception is caught, shown as an error status and logged,
    ''' so a bad feed never escapes to the caller.
    ''' </summary>
    Private Sub ProcXMLeMonitor(ByVal E As String, ByVal EMoniIndex As Integer)
        Try
            ' Falls back to index 1 when no eMonitorGrRO entry exists for the given index, so
            ' incident processing always gets a filled slot.
            If IsNothing(eMonitorGrRO(EMoniIndex)) Then EMoniIndex = 1
            Dim IcE, IcEM As Integer
            IcE = 0
            IcEM = 0
            Dim xdatengelesen As Boolean = False

            '<Einsaetze>
            If E.Contains("<Einsaetze>") And E.Contains("<Einsatz>") Then
                ' Marks that the feed held usable data, so the "keine LEIS Daten" status below is
                ' skipped.
                xdatengelesen = True
                ' Only the first Einsaetze block is used; every Einsatz inside it is handled, and
                ' the count goes into the status line.
                Dim XEinsaetze As List(Of String) = XtractXMLall(XtractFirstLeer(E, "<Einsaetze>", "</Einsaetze>"), "<Einsatz>", "</Einsatz>")
                IcE = XEinsaetze.Count
                For Each XEinsatz In XEinsaetze
                    ProcXMLeMonitorEinsatz(XEinsatz, EMoniIndex)
                Next
            End If
            '<Uebersicht>
            If E.Contains("<Uebersicht>") Then
                xdatengelesen = True
                ' Vehicles listed in the Uebersicht are handled without an incident context, so
                ' they update status and position only.
                Dim XUebersicht As String = XtractFirstLeer(E, "<Uebersicht>", "</Uebersicht>")
                If XUebersicht.Contains("<Einsatzmittel>") Then
                    Dim XEM As List(Of String) = XtractXMLall(XUebersicht, "<Einsatzmittel>", "</Einsatzmittel>")
                    IcEM = XEM.Count
                    For Each XEinsatzmittel In XEM
                        ProcXMLeMonitorEM(XEinsatzmittel)
                    Next
                End If
            End If
            ' The status line always shows both counts, which are 0 when a section is missing, and
            ' it is marked when the feed reports maintenance.
            If E.Contains("<Wartung>true</Wartung>") Then
                StatuseMonitor(Now.ToString("HH:mm:ss") + " - " + IcEM.ToString + " EM, " + IcE.ToString + " Eins. (Wartung!)")
            Else
                StatuseMonitor(Now.ToString("HH:mm:ss") + " - " + IcEM.ToString + " EM, " + IcE.ToString + " Einsätze")
            End If
            ' When neither section was found, this second status follows the count line written
            ' just above.
            If Not xdatengelesen Then StatuseMonitor(Now.ToString("HH:mm:ss") + " - keine LEIS Daten")
        Catch ex As Exception
            StatuseMonitor(Now.ToString("HH:mm:ss") + " - LEIS Fehler!")
            ErrLogWrite("ProcXMLeMonitor:" + ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Applies one vehicle block to status and map. Blocks without a Status tag are ignored.
    ''' </summary>
    Private Sub ProcXMLeMonitorEM(ByVal E As String)
        If E.Contains("<Status>") Then
            Dim EM_Name As String = XtractFirstLeer(E, "<Name>", "</Name>")
            ' Val returns 0 for a missing or non-numeric FMS, and a status of 0 is rejected below.
            Dim EM_FMS As Integer = Val(XtractFirstLeer(E, "<FMS>", "</FMS>"))
            ' The default time of two minutes ago is kept when Zeit is missing or cannot be
            ' converted to a Date. That conversion throws, and the exception is swallowed on
            ' purpose.
            Dim EM_Zeit As Date = Now.AddMinutes(-2)
            Dim EM_WGSX As Double = Val(XtractFirstLeer(E, "<WGS_X>", "</WGS_X>"))
            Dim EM_WGSY As Double = Val(XtractFirstLeer(E, "<WGS_Y>", "</WGS_Y>"))
            Try
                EM_Zeit = XtractFirstLeer(E, "<Zeit>", "</Zeit>")
            Catch ex As Exception
            End Try
            Dim EMName As String = EMtoFMS(EM_Name)
            ' Only vehicles that EMtoFMS knows, and that report a status above 0, are updated.
            If EMName <> "" And EM_FMS > 0 Then
                SetStatus(EMName, EM_FMS, EM_Zeit)
                ' A position is sent only when WGS_Y is above 0, so a missing coordinate (Val
                ' gives 0) does not move the vehicle.
                If EM_WGSY > 0 Then SetPositionToAll(EMName, New PointF(EM_WGSX, EM_WGSY))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the Delimiter-joined record that was written into Paket, or "" when nothing changed,
    ''' when the vehicle is not mapped or when an error occurs.
    ''' </summary>
    Private Function ProcXMLeMonitorEinsatzEM(ByVal E As String, ByVal EID As String) As String
        Dim ret As String = ""
        Try
            If E.Contains("<Status>") Then
                Dim EM_Name As String = XtractFirstLeer(E, "<Name>", "</Name>")
                Dim EM_FMS As Integer = Val(XtractFirstLeer(E, "<FMS>", "</FMS>"))
                Dim EM_Info As String = XtractFirstLeer(E, "<Beschreibung>", "</Beschreibung>")
                Dim EM_WGSX As Double = Val(XtractFirstLeer(E, "<WGS_X>", "</WGS_X>"))
                Dim EM_WGSY As Double = Val(XtractFirstLeer(E, "<WGS_Y>", "</WGS_Y>"))
                Dim EM_Zeit As Date = Now.AddMinutes(-2)
                Try
                    EM_Zeit = XtractFirstLeer(E, "<Zeit>", "</Zeit>")
                Catch ex As Exception
                End Try
                Dim EMName As String = EMtoFMS(EM_Name)
                If EMName <> "" And EM_FMS > 0 Then
                    SetStatus(EMName, EM_FMS, EM_Zeit)
                    If EM_WGSY > 0 Then SetPositionToAll(EMName, New PointF(EM_WGSX, EM_WGSY))
                End If
                ' Vehicles unknown to EMtoFMS still get a name for the record, "F" followed by a
                ' 7-character GetHash2 value of the raw name. This happens only after SetStatus
                ' has been skipped for them.
                If EMName = "" Then EMName = "F" + GetHash2(EM_Name, 7, "ABCDEF1234567890")
                Dim EMNameE As String = EMtoELIONnichtLeer(EM_Name)
                If EMName <> "" And EMNameE <> "" And EM_FMS > 0 Then
                    Dim Lp, Lf As Integer
                    Try
                        ' Lp is the incident's row in Paket. The loop scans that row's slots in
                        ' order and stops at the first slot that matches or is empty.
                        Lp = PaketNr(EID)
                        For Lf = LBound(Paket, 2) To UBound(Paket, 2)
                            If Not Paket(Lp, Lf) Is Nothing AndAlso Paket(Lp, Lf) <> "" Then
                                Dim pa() As String = Split(Paket(Lp, Lf), Delimiter)
                                ' Only entries with at least 6 fields, type "42" in field 3 and a
                                ' Delimiter2 list in field 5 are treated as vehicle records.
                                If UBound(pa) > 4 AndAlso pa(3) = "42" _
                                        AndAlso pa(5).Contains(Delimiter2) Then
                                    Dim pa0() As String = Split(pa(5), Delimiter2)
                                    ' The record must belong to this vehicle and have at least 12
                                    ' subfields, indices 0 to 11. Other entries are passed over.
                                    If pa0(0) = EMNameE And UBound(pa0) > 10 Then
                                        Dim fz1 As New EDokuFahrzeugClass
                                        fz1.Name = pa0(0)
                                        ' An empty FMS field takes the mapped name, and an empty
                                        ' Info field takes this feed's Beschreibung.
                                        fz1.FMS = pa0(3)
                                        If fz1.FMS = "" Then fz1.FMS = EMName
                                        fz1.Staerke = pa0(1)
                                        If pa0(2) <> "" Then fz1.Abschnitt = pa0(2)
                                        fz1.Info = pa0(4)
                                        If fz1.Info = "" Then fz1.Info = EM_Info
                                        ' The subfield order is not the status order: 8→S1, 9→S2,
                                        ' 6→S3, 7→S4, 10→S7, 11→S8. Fields 12 to 14 and field 15
                                        ' are read only if present.
                                        fz1.DateTimeS1 = XDate(pa0(8))
                                        fz1.DateTimeS2 = XDate(pa0(9))
                                        fz1.DateTimeS3 = XDate(pa0(6))
                                        fz1.DateTimeS4 = XDate(pa0(7))
                                        fz1.DateTimeS7 = XDate(pa0(10))
                                        fz1.DateTimeS8 = XDate(pa0(11))
                                        If UBound(pa0) >= 14 Then
                                            fz1.DateTimeZugeteilt = XDate(pa0(12))
                                            fz1.DateTimeUebermittelt = XDate(pa0(13))
                                            fz1.AGT = pa0(14)
                                            If UBound(pa0) >= 15 Then fz1.DateTimeS6 = XDate(pa0(15))
                                        End If
                                        Dim dirty As Boolean = False
                                        ' Status 1 or 2 is recorded only after an S3 or S4 time
                                        ' later than 2002 exists, and only when the report is
                                        ' newer than both of them. For example, with S4 at 10:20,
                                        ' a status 1 reported at 10:15 is ignored, while one
                                        ' reported at 10:30 sets S1.
                                        If EM_FMS = 1 AndAlso (fz1.DateTimeS3.Year > 2002 Or fz1.DateTimeS4.Year > 2002) _
                                                AndAlso EM_Zeit > fz1.DateTimeS3 AndAlso EM_Zeit > fz1.DateTimeS4 _
                                                AndAlso EM_Zeit <> fz1.DateTimeS1 Then
                                            fz1.DateTimeS1 = EM_Zeit
                                            dirty = True
                                        End If
                                        If EM_FMS = 2 AndAlso (fz1.DateTimeS3.Year > 2002 Or fz1.DateTimeS4.Year > 2002) _
                                                AndAlso EM_Zeit > fz1.DateTimeS3 AndAlso EM_Zeit > fz1.DateTimeS4 _
                                                AndAlso EM_Zeit <> fz1.DateTimeS2 Then
                                            fz1.DateTimeS2 = EM_Zeit
                                            dirty = True
                                        End If
                                        ' Status 3, 4, 6, 7 and 8 overwrite their time whenever it
                                        ' differs, even with an older time. Status 5 changes
                                        ' nothing.
                                        If EM_FMS = 3 AndAlso EM_Zeit <> fz1.DateTimeS3 Then
                                            fz1.DateTimeS3 = EM_Zeit
                                            dirty = True
                                        End If
                                        If EM_FMS = 4 AndAlso EM_Zeit <> fz1.DateTimeS4 Then
                                            fz1.DateTimeS4 = EM_Zeit
                                            dirty = True
                                        End If
                                        If EM_FMS = 6 AndAlso EM_Zeit <> fz1.DateTimeS6 Then
                                            fz1.DateTimeS6 = EM_Zeit
                                            dirty = True
                                        End If
                                        If EM_FMS = 7 AndAlso EM_Zeit <> fz1.DateTimeS7 Then
                                            fz1.DateTimeS7 = EM_Zeit
                                            dirty = True
                                        End If
                                        If EM_FMS = 8 AndAlso EM_Zeit <> fz1.DateTimeS8 Then
                                            fz1.DateTimeS8 = EM_Zeit
                                            dirty = True
                                        End If
                                        ' A changed record is written back with the marker "&" and
                                        ' this station's EigeneID. For example: EID, then
                                        ' "05.03.24 10:30:00", EigeneID, "42", "&", and then the
                                        ' fields from fz1.ToString.
                                        If dirty Then
                                            ret = EID + Delimiter + EM_Zeit.ToString("dd.MM.yy HH:mm:ss") + _
                                                Delimiter + EigeneID + Delimiter + "42" + Delimiter + "&" +
                                                Delimiter + fz1.ToString
                                            Paket(Lp, Lf) = ret
                                        End If
                                        ' Returns right after the matching record, so "" here
                                        ' means the record was found but not changed.
                                        Return ret
                                    End If
                                End If
                            Else
                                ' Reaching an empty slot means no matching record came before it.
                                ' A new record is built there, and any entries after that slot are
                                ' never checked.
                                Dim fz1 As New EDokuFahrzeugClass
                                fz1.Name = EMNameE
                                fz1.FMS = EMName
                                fz1.Info = EM_Info
                                If EM_FMS = 3 Then fz1.DateTimeS3 = EM_Zeit
                                If EM_FMS = 4 Then fz1.DateTimeS4 = EM_Zeit
                                If EM_FMS = 6 Then fz1.DateTimeS6 = EM_Zeit
                                If EM_FMS = 7 Then fz1.DateTimeS7 = EM_Zeit
                                If EM_FMS = 8 Then fz1.DateTimeS8 = EM_Zeit
                                ' Status 1 and 2 never create a record. Status 5 creates one with
                                ' no time set. A new record carries the marker "+".
                                If EM_FMS > 2 Then
                                    ret = EID + Delimiter + EM_Zeit.ToString("dd.MM.yy HH:mm:ss") +
                                        Delimiter + EigeneID + Delimiter + "42" + Delimiter + "+" +
                                        Delimiter + fz1.ToString
                                    Paket(Lp, Lf) = ret
                                End If
                                Return ret
                            End If
                        Next
                    Catch ex As Exception
                        ' Errors such as a failed PaketNr lookup or a bad index are logged, and
                        ' the function returns "".
                        ErrLogWrite("ProxXMLeMonitorEinsatzEM: " + ex.ToString)
                    End Try
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("ProxXMLeMonitorEinsatzEM: " + ex.ToString)
        End Try
        ' This point is reached when the vehicle block was skipped, when an error occurred, or
        ' when no slot matched or was empty.
        Return ret
    End Function

#End Region

End Class
