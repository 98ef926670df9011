' Keeps a TCP link to a status server and turns the CRLF-terminated text it sends into vehicle
' status and position updates. A timer opens and reopens the link. An asynchronous read loop
' passes each received chunk to the UI thread, where UpdateHistory joins the chunks into lines and
' routes each line by its format to ProcCrusaderData or ProcFMS32data. Those parsers pick out the
' vehicle identifier, the status and the position text. SetStatus and ProcGPSStatus then update
' the Fzg array and the FMScoll collection and forward encrypted records through sAAF and
' UpstreamAAFSendData. TCl, DataCl and TClReceive are shared between the timer, the read callback
' and the UI thread.
Imports System.IO.File
Imports System.Text
Imports System.Net.Sockets
Imports System.IO
Imports System.Globalization

Imports EVA_Server.TCPsck
Imports System.Threading
Imports System.Runtime.Remoting.Channels

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    '** Systemvariablen **

    Private Sub TimerCheckConnect_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimerCheckConnect.Tick
        'Verbindung
        Try
            ' With no usable address or port, the timer calls UpdateTCstatus or hides the labels,
            ' then switches itself off, so nothing in this method turns checking back on.
            ' Otherwise each tick reconnects when TCl has been cleared, which every failure path
            ' in this file does by setting it to Nothing. Each tick also starts the sAAF listener
            ' on AAFLocalPort if it is not open.
            If ServerAdr.Trim = "" Or ServerPort < 1 Then
                If TCServerAdr = "" Or TCServerPort < 1 Then
                    lblStatus1.Text = "Kein Server"
                    lblStatus1.BackColor = Color.FromKnownColor(KnownColor.Control)
                    lblStatus1.Visible = False : lblFMSServer.Visible = False
                Else
                    'TC
                    UpdateTCstatus()
                End If
                TimerCheckConnect.Enabled = False
                Exit Sub
            Else
                lblStatus1.Visible = True
                lblFMSServer.Visible = True
                If TCl Is Nothing Then
                    lblStatus1.Text = "Getrennt!"
                    lblStatus1.BackColor = Color.Red

                    ' Only ports above 1 are tried here; port 1 passes the outer check but shows
                    ' "Kein Server".
                    If ServerPort > 1 Then
                        ConnectToServer(ServerAdr, ServerPort)
                    Else
                        lblStatus1.Text = "Kein Server"
                        lblStatus1.BackColor = Color.FromKnownColor(KnownColor.Control)
                    End If

                Else
                    lblStatus1.Text = ServerAdr & ":" & ServerPort.ToString & " > Verbunden"
                    lblStatus1.BackColor = Color.Green
                End If
            End If

            'Server mit Schlüssel
            If AAFLocalPort > 0 Then
                If sAAF.Open = False Then sAAF.Listen(AAFLocalPort)
            End If


        Catch ex As Exception
            ErrLogWrite("TimerCheckConnFMS:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing while TCl exists, so a live connection is never replaced; the other paths clear
    ''' TCl to make the next call build a new one.
    ''' </summary>
    Public Sub ConnectToServer(ByVal IPAddr As String, ByVal Port As Integer)
        If IPAddr.Trim = "" Or Port < 1 Then Exit Sub

        If TCl Is Nothing Then
            'Sub für Verbindung
            TCl = New Net.Sockets.TcpClient
            Try
                TCl.SendTimeout = 1000
                TCl.Connect(IPAddr, Port)

                ' ReDim takes an upper bound, so the buffer has ReceiveBufferSize + 1 bytes and
                ' the BeginRead count of ReceiveBufferSize always fits.
                ReDim DataCl(TCl.ReceiveBufferSize) ' ReDim der Puffers: Die Größe des Puffers wird auf die Größe des Empfangspuffers der TcpClient-Klasse eingestellt
                ' The read chain starts here and is renewed by ReceiveMessage after each chunk;
                ' without this first call nothing would ever be received.
                TCl.GetStream.BeginRead(DataCl, 0, TCl.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing) ' Erster asynchroner Lesevorgang

                'Timer KeepAlive starten
                TimerKeepalive.Enabled = True

                'Alarm FMS32 Password nach PASS versenden (wenn Passwort vorhanden)
                If CruPW <> "" Then
                    If TCl.Connected Then
                        ' The password line is ASCII and ends in CRLF, like the lines the server
                        ' sends. A failed write only clears TCl, which leaves the next timer tick
                        ' to reconnect.
                        Dim Nachricht As String = "PASS:" & CruPW & vbCrLf
                        Try
                            SyncLock TCl.GetStream
                                Dim stream As NetworkStream = TCl.GetStream
                                Dim sendBytes As Byte() = Encoding.ASCII.GetBytes(Nachricht)
                                stream.Write(sendBytes, 0, sendBytes.Length)
                            End SyncLock
                        Catch ex As Exception
                            TCl = Nothing
                        End Try
                    End If
                End If

                lblStatus1.Text = "Verbunden"
                lblStatus1.BackColor = Color.Green
            Catch ex As Exception
                ErrLogWrite("TClConn - getr:" & ex.ToString)
                ' Each failed connect slows the retry timer by 20000 ms while the interval is at
                ' most 240000 ms. For example, 20000 grows step by step to 240000 and then 260000,
                ' where it stays. Disabling and re-enabling the timer makes the new interval take
                ' effect.
                If TimerCheckConnect.Interval < 240001 And TimerCheckConnect.Enabled Then
                    TimerCheckConnect.Enabled = False
                    TimerCheckConnect.Interval += 20000
                    TimerCheckConnect.Enabled = True
                End If
                TCl = Nothing
                lblStatus1.Text = "Getrennt!"
                lblStatus1.BackColor = Color.Red
            End Try
        End If
    End Sub
    ''' <summary>
    ''' As the BeginRead callback, this runs on a worker thread, so form work is handed over with
    ''' Me.Invoke and reading resumes only after UpdateHistory has returned. Any exception,
    ''' including TCl already being Nothing, ends the loop by clearing TCl.
    ''' </summary>
    Private Sub ReceiveMessage(ByVal ar As System.IAsyncResult)
        ' Deklaration / Initialisierung der Variablen
        Try
            Dim intReceive As Integer

            intReceive = TCl.GetStream.EndRead(ar) ' Fertigstellen des asynchronen Lesevorgangs, die Bytes, die vom Server empfangen werden, werden gelesen
            ' Zero bytes means the peer closed the stream; the client is closed and cleared, so the
            ' next TimerCheckConnect tick reconnects.
            If intReceive < 1 Then
                TCl.Close()
                TCl = Nothing
                Exit Sub
            End If

            Dim str(0) As Object
            ' Each chunk is decoded on its own with the system default code page; one chunk may
            ' hold several lines or part of one, and UpdateHistory sorts that out.
            str(0) = System.Text.Encoding.Default.GetString(DataCl, 0, intReceive) ' Wandeln der Bytes, die mit der Methode GetString() der Codierung um in eine Zeichenfolge
            Me.Invoke(New delUpdateHistory(AddressOf UpdateHistory), str) ' Aufruf der Methode UpdateHistory() um den String zur "Message History" aufzuzeichnen
            TCl.GetStream.BeginRead(DataCl, 0, TCl.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing) ' Erneuter asynchroner Lesevorgang
        Catch ex As Exception
            TCl = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Writes the message as given, with the default code page and no line ending added, and only
    ''' while the client exists and reports connected. A failed write clears TCl so the timer
    ''' reconnects.
    ''' </summary>
    Public Sub ServerFMSSendData(ByVal Message As String)
        Try
            If TCl IsNot Nothing Then
                If TCl.Connected Then
                    Dim sendBytes As [Byte]() = Encoding.Default.GetBytes(Message)
                    TCl.GetStream.Write(sendBytes, 0, sendBytes.Length)
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("TClSendData:" & ex.ToString)
            TCl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs on the UI thread. It appends the chunk to TClReceive and splits on CRLF; when the text
    ''' does not end in CRLF, the last piece is an unfinished line and is kept for the next chunk.
    ''' Example: "A\r\nB" dispatches "A" and keeps "B"; a later "C\r\n" makes "BC\r\n", which
    ''' dispatches "BC" and an empty piece that matches no rule. A line can match both the "#![]!#"
    ''' test and a prefix test, and then it goes to both parsers.
    ''' </summary>
    Public Sub UpdateHistory(ByVal str As String)
        'TClReceive vervollständigen
        Try
            TClReceive &= str
            Dim S() As String = Split(TClReceive, vbCrLf)

            If TClReceive.EndsWith(vbCrLf) = False Then
                'Unvollständige Nachricht am Ende
                TClReceive = S(UBound(S))
                For Pos As Integer = LBound(S) To UBound(S) - 1
                    If S(Pos).Contains("#![]!#") Then
                        ProcCrusaderData(S(Pos))
                    End If
                    If S(Pos).StartsWith("ZVEI") Then ProcFMS32data(S(Pos))
                    If S(Pos).StartsWith("FMSTlg") Then ProcFMS32data(S(Pos))
                    If S(Pos).StartsWith("POC") Then ProcFMS32data(S(Pos))
                Next

            Else
                'Alle Datenpakete komplett
                TClReceive = ""
                ' The empty piece after the final CRLF is also visited here and matches nothing.
                For Pos As Integer = LBound(S) To UBound(S)
                    If S(Pos).Contains("#![]!#") Then
                        ProcCrusaderData(S(Pos))
                    End If
                    If S(Pos).StartsWith("ZVEI") Then ProcFMS32data(S(Pos))
                    If S(Pos).StartsWith("FMSTlg") Then ProcFMS32data(S(Pos))
                    If S(Pos).StartsWith("POC") Then ProcFMS32data(S(Pos))
                Next

            End If
        Catch ex As Exception
            'Bei Initialisieren - Ignorieren
        End Try
    End Sub
    ''' <summary>
    ''' Only a connected client is closed and cleared. A client that is not connected stays in TCl,
    ''' so ConnectToServer will not replace it until another path clears it.
    ''' </summary>
    Private Sub DisconnectFromServer()
        Try
            If TCl IsNot Nothing Then
                If TCl.Connected Then
                    TCl.Close()
                    TCl = Nothing

                    lblStatus1.Text = "Getrennt!"
                    lblStatus1.BackColor = Color.Red
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Parses a tab-separated line whose first field names the format; lines without a tab are
    ''' ignored. For "FMSTlg" lines with at least nine fields, field 1 must be an 8-character
    ''' identifier, field 6 is the status, and field 8 equal to "0" selects the normal path. On that
    ''' path, status 10 with an exactly 8-character field 13 is a position for ProcGPSStatus, and
    ''' any other status goes to ProcStatusFzg.
    ''' </summary>
    Private Sub ProcFMS32data(ByVal SD As String)
        Try
            Dim F As String = ""
            Dim Status As Integer = 0
            Dim FMSOK As Integer = 0
            Dim KurzText As String = ""

            If SD.Contains(vbTab) Then
                'Zerlegen
                Dim Portion() As String = Split(SD, vbTab)

                'ZVEI
                If Portion(0) = "ZVEI" Then
                    F = Portion(1)
                End If

                'POC - Empfang
                If Portion(0) = "POC" And UBound(Portion) >= 5 Then
                    'FMS auffüllen
                    Dim ISSI As String = Val(Portion(1)).ToString("0000000")
                    Dim GruppenID As String = Portion(2).Trim

                    Dim TextE As String = Portion(3).Replace("[EOT]", "").Replace("<NUL>", "")
                End If

                'FMSTlg
                If Portion(0) = "FMSTlg" And UBound(Portion) >= 8 Then
                    'Kennung
                    F = Trim(Portion(1))
                    If Len(F) <> 8 Then Exit Sub
                    ' Val gives 0 for non-numeric text, and ProcStatusFzg drops status 0.
                    Status = Val(Portion(6))
                    If Portion(8) = "0" Then FMSOK = 0 Else FMSOK = 1
                    If FMSOK = 0 Then
                        If Status <> 10 Then ProcStatusFzg(F, Status)
                        If Status = 10 Then
                            If UBound(Portion) >= 13 Then KurzText = Trim(Portion(13)) Else KurzText = ""
                            If KurzText.Length = 8 Then ProcGPSStatus(F, KurzText)
                        End If
                    Else
                        'GPS Fehler
                        If Status = 10 And UBound(Portion) >= 13 Then
                            KurzText = Trim(Portion(13))
                            ' Drops a trailing three-character group ending in ")" and then any
                            ' left-over "(": "ABC (1)" becomes "ABC", and "ABC (12)" becomes "ABC
                            ' (" and then "ABC".
                            If Strings.Right(KurzText, 1) = ")" And Len(KurzText) >= 3 Then
                                KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 3))
                                If Strings.Right(KurzText, 1) = "(" Then KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 1))

                            End If
                        End If
                    End If
                End If

            End If
        Catch ex As Exception
            ErrLogWrite("ProcFMS32data:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Parses a record whose fields are separated by "#![]!#"; it needs at least seven fields.
    ''' Field 2 is the identifier, field 3 the status or record kind, field 5 equal to "false"
    ''' selects the normal path, and field 11 carries text. Records starting "#!XX" and records of
    ''' kind "16" or "17" end without a status update.
    ''' </summary>
    Private Sub ProcCrusaderData(ByVal S As String)
        Try
            'Quit-msg
            If Strings.Left(S, 4) = "#!XX" Then Exit Sub

            Dim F As String = ""
            Dim Status As Integer = 0
            Dim FMSOK As Integer = 0
            Dim KurzText As String = ""

            Dim S2() As String = Split(S, "#![]!#")
            If UBound(S2) > 5 Then
                'POCSAG
                If S2(3) = "16" Or S2(3) = "17" Then
                    'KLIC wird im BoS-Client-Telegramm ebenfalls gesendet
                    If S2(3) = "16" Then F = S2(2)
                    If S2(3) = "17" Then
                        Dim tmpS As String = S2(2).Trim
                        If InStr("ABCDE", Strings.Right(tmpS, 1)) > 0 Then
                            Dim ChannelLetter As String = Strings.Right(tmpS, 1)
                            tmpS = Strings.Left(tmpS, Len(tmpS) - 1)
                        End If
                        Dim ChannelNumber As String = CInt(Val(S2(6)) + 1).ToString
                        If UBound(S2) >= 11 Then
                            Dim TextE As String = S2(11).Replace("[EOT]", "").Replace("<NUL>", "")
                        End If
                    End If

                    Exit Sub
                End If

                'FMS32
                If S2(5) = "false" Then FMSOK = 0 Else FMSOK = 1
                F = S2(2)
                Status = Val(S2(3))
                If FMSOK = 0 Then
                    ' Every status is passed on, and ProcStatusFzg keeps only 1 to 4 and 6 to 8.
                    ' Status 10 therefore reaches it and is dropped there, while its position text
                    ' is handled below.
                    ProcStatusFzg(F, Status)
                    If Status = 10 AndAlso UBound(S2) >= 11 Then
                        If S2(11).Contains("F_GPSINFO") Then
                            ' The GPS prefix is removed and apostrophes become spaces, trimmed at
                            ' the ends, before the hex is decoded.
                            KurzText = Trim(Strings.Replace(S2(11), "EGLOF_GPSINFO : ", ""))
                            If KurzText.Contains("'") Then KurzText = Trim(Strings.Replace(KurzText, "'", " "))
                            ProcGPSStatus(F, KurzText)
                        End If
                    End If
                Else
                    'GPS Fehler / Kontextmeldungen
                    If Status = 10 AndAlso UBound(S2) >= 11 Then
                        ' Uses the same trailing-group trimming as ProcFMS32data, after ";TRN" is
                        ' rewritten to "&TRN".
                        KurzText = Trim(Strings.Replace(S2(11), ";TRN", "&TRN"))
                        If Strings.Right(KurzText, 1) = ")" And Len(KurzText) >= 3 Then
                            KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 3))
                            If Strings.Right(KurzText, 1) = "(" Then KurzText = Trim(Strings.Left(KurzText, Len(KurzText) - 1))

                        End If
                    End If
                End If
            End If

        Catch ex As Exception
            ErrLogWrite("ProcCruData:" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' An 8-character identifier passes only if its first character is in FMSFilterOrg and its
    ''' second in FMSFilterLand; identifiers of any other length skip the filter.
    ''' </summary>
    Private Sub ProcStatusFzg(ByVal F As String, ByVal Status As Integer)
        Try
            If F.Length = 8 Then
                'Filterkriterien Orgs und Länder
                If Not FMSFilterOrg.Contains(F.Substring(0, 1)) Then Exit Sub
                If Not FMSFilterLand.Contains(F.Substring(1, 1)) Then Exit Sub
            End If

            ' And binds tighter than Or, so this reads (1 to 4) or (6 to 8); statuses 0, 5, 9 and
            ' 10 are dropped.
            If Status > 0 And Status < 5 Or Status > 5 And Status < 9 Then SetStatus(F, Status)
        Catch ex As Exception
            ErrLogWrite("ProcSFzg:" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Takes a position that is already decoded. A seven-character number strictly between 1000000
    ''' and 9900000 that is not an FMScoll key is first converted by EMtoFMS2. If a vehicle lists
    ''' the result as ISSI1, ISSI2 or ISSI3, it is replaced by that vehicle's FMS; otherwise the
    ''' converted value is used.
    ''' </summary>
    Private Sub ProcGPSStatus(ByVal FMS As String, ByVal Location As PointF)
        'System Fahrzeug-Zuordnung checken
        Try
            If (FMS.Length = 7 AndAlso Val(FMS) > 1000000) And Val(FMS) < 9900000 Then
                'Wir checken nur, wenn neue FMS
                If Not FMScoll.Contains(FMS) Then
                    FMS = EMtoFMS2(FMS)
                    For Each FZ As FahrzeugClass In FMScoll
                        If FZ.ISSI1 = FMS Or FZ.ISSI2 = FMS Or FZ.ISSI3 = FMS Then
                            FMS = FZ.FMS
                            Exit For
                        End If
                    Next
                End If
            End If

            ' A zero X or Y means no position, so nothing is sent or stored. Coordinates are
            ' written with en-US formatting to six decimals, so the decimal point is fixed, and
            ' the time is sent as Now.ToBinary. Only clients filtered by this identifier receive
            ' the record.
            If ((AAFLocalPort > 0 AndAlso (sAAF.ClientCount > 0)) And Location.X <> 0 And Location.Y <> 0) Then
                sAAF.SendToAllClientsFiltered(Encrypt(":FP:" & Delimiter & FMS & Delimiter & Location.X.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Location.Y.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Now.ToBinary.ToString & Delimiter & vbCrLf, AAFServerKey), FMS)
            End If

            'die Updatezeit in den Collections anpassen
            If FMScoll.Contains(FMS) And Location.X <> 0 And Location.Y <> 0 Then
                Dim FZ As FahrzeugClass = FMScoll.Item(FMS)
                FZ.Position = Location
                FZ.ZeitPosition = Now

                ' Removing and re-adding under the same key stores the updated object and moves it
                ' to the end of the collection's order.
                FMScoll.Remove(FMS)
                FMScoll.Add(FZ, FMS)
            End If
        Catch ex As Exception
            ErrLogWrite("ProcGPSStatusPos:" & ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Decodes the 8-character hex position text after the same org and country filter as
    ''' ProcStatusFzg. Unlike the PointF overload, it does not map identifiers, and it sends the
    ''' position to all sAAF clients without filtering.
    ''' </summary>
    Private Sub ProcGPSStatus(ByVal FMS As String, ByVal KurzText As String)
        Try
            If FMS.Length = 8 Then
                'Filterkriterien Orgs und Länder
                If Not FMSFilterOrg.Contains(FMS.Substring(0, 1)) Then Exit Sub
                If Not FMSFilterLand.Contains(FMS.Substring(1, 1)) Then Exit Sub
            End If

            Dim Location As PointF = Hex2GradN(KurzText)
            If ((AAFLocalPort > 0 AndAlso (sAAF.ClientCount > 0)) And Location.X <> 0 And Location.Y <> 0) Then
                sAAF.SendToAllClients(Encrypt(":FP:" & Delimiter & FMS & Delimiter & Location.X.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Location.Y.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Now.ToBinary.ToString & Delimiter & vbCrLf, AAFServerKey))
            End If

            'die Updatezeit in den Collections anpassen
            If FMScoll.Contains(FMS) And Location.X <> 0 And Location.Y <> 0 Then
                Dim FZ As FahrzeugClass = FMScoll.Item(FMS)
                FZ.Position = Location
                FZ.ZeitPosition = Now

                FMScoll.Remove(FMS)
                FMScoll.Add(FZ, FMS)
            End If
        Catch ex As Exception
            ErrLogWrite("ProcGPSStatus:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Returns (0,0) for anything it cannot use: a length other than 8, text starting "00000", a
    ''' second value whose two lowest bits are not both set, or invalid hex. The first value is the
    ''' first four hex digits and the second is the five digits from the fourth on, so the fourth
    ''' digit belongs to both.
    ''' </summary>
    Private Function Hex2GradN(ByVal Wert As String) As PointF
        Try
            If Wert.Length <> 8 Then Return New PointF(0, 0)
            If Wert.StartsWith("00000") Then Return New PointF(0, 0)

            'Breitengrad/Laengengrad innerhalb 
            Dim iBreitengrad, iLaengengrad, dBreitengrad, dLaengengrad As Long
            iBreitengrad = Convert.ToInt32(Strings.Left(Wert, 4), 16)
            iLaengengrad = Convert.ToInt32(Mid(Wert, 4), 16)

            'Compatible Check (und Noise)
            If ((iLaengengrad And &H3) <> &H3) Then Return New PointF(0, 0) '&H03D20763 >> Compatibilty Bit > old Hexa

            'Rechnung interpretierbare GPS-Umrechnung
            dBreitengrad = (iBreitengrad And &HFFFE) * 64
            dLaengengrad = (iLaengengrad And &H1FFFC) * 16

            Dim Breitengrad, Laengengrad As Long
            ' The threshold picks which offset multiple is added: values below 2097152 use
            ' GPSOffsetL1 and the rest use GPSOffsetL2. The second value works the same way with
            ' 1048576 and GPSOffsetB1/B2.
            If (dBreitengrad < 2097152) Then
                Breitengrad = dBreitengrad + 4194304 * GPSOffsetL1
            Else
                Breitengrad = dBreitengrad + 4194304 * GPSOffsetL2
            End If

            If (dLaengengrad < 1048576) Then
                Laengengrad = dLaengengrad + 2097152 * GPSOffsetB1
            Else
                Laengengrad = dLaengengrad + 2097152 * GPSOffsetB2
            End If

            ' Dividing Long by Long with / is Double division, and PointF then stores the results
            ' as Single.
            Hex2GradN = New PointF(Breitengrad / 1000000, Laengengrad / 1000000)

        Catch ex As Exception
            Return New PointF(0, 0)
        End Try
    End Function
    ''' <summary>
    ''' Stamps the status with the current time.
    ''' </summary>
    Public Sub SetStatus(ByVal FMS As String, ByVal Status As Integer)
        SetStatus(FMS, Status, Now)
    End Sub
    ''' <summary>
    ''' Ignores status 0, 5 and anything above 8. Seven-digit numbers strictly between 1000000 and
    ''' 9000000 that are not yet in FMScoll are mapped to a vehicle FMS, as in ProcGPSStatus. A
    ''' report is applied only when its time is strictly later than the stored one, so a repeat with
    ''' the same or an older time changes nothing; StatusLetzterTimestamp is still set. Example:
    ''' 10:00:05 against a stored 10:00:00 gives 5 seconds and is applied.
    ''' </summary>
    Public Sub SetStatus(ByVal FMS As String, ByVal Status As Integer, ByVal Zeit As DateTime)
        If Status < 1 Or Status = 5 Or Status > 8 Then Exit Sub
        Try
            StatusLetzterTimestamp = Now

            'System Fahrzeug-Zuordnung checken
            If (FMS.Length = 7 AndAlso IsNumber(FMS) AndAlso (Val(FMS) > 1000000 And Val(FMS) < 9000000)) Then

                'Wir checken nur, wenn neue FMS
                If Not FMScoll.Contains(FMS) Then
                    FMS = EMtoFMS2(FMS)
                    For Each FZ As FahrzeugClass In FMScoll
                        If FZ.ISSI1 = FMS Or FZ.ISSI2 = FMS Or FZ.ISSI3 = FMS Then
                            FMS = FZ.FMS
                            Exit For
                        End If
                    Next
                End If
            End If

            ' Becomes True when an Fzg entry was updated and sent, which skips the later send
            ' unless the FMScoll step resets it.
            Dim FMScollKomplett As Boolean = False

            'die Updatezeit in den Collections anpassen
            Dim FZs As FahrzeugClass : FZs = New FahrzeugClass
            ' Only the first Fzg entry with this FMS and an older time is updated. Its record goes
            ' to sAAF clients filtered by FMS and, when SendeFMS is positive, upstream with the
            ' upstream key.
            For FZIndex As Integer = LBound(Fzg) To UBound(Fzg)
                If Fzg(FZIndex) IsNot Nothing Then
                    If Fzg(FZIndex).FMS = FMS Then
                        If Zeit.Subtract(Fzg(FZIndex).ZeitStatus).TotalSeconds > 0 Then
                            'Neuer Zeitstempel
                            Fzg(FZIndex).Status = Status
                            Fzg(FZIndex).ZeitStatus = Zeit
                            If Status = 1 Then Fzg(FZIndex).Status1Zeit = Zeit
                            If Status = 2 Then Fzg(FZIndex).Status2Zeit = Zeit
                            If Status = 3 Then Fzg(FZIndex).Status3Zeit = Zeit
                            If Status = 4 Then Fzg(FZIndex).Status4Zeit = Zeit
                            If Status = 6 Then Fzg(FZIndex).Status6Zeit = Zeit
                            If Status = 7 Then Fzg(FZIndex).Status7Zeit = Zeit
                            If Status = 8 Then Fzg(FZIndex).Status8Zeit = Zeit

                            If AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then sAAF.SendToAllClientsFiltered(Encrypt(Fzg(FZIndex).FahrzeugClass2String(Fzg(FZIndex), Delimiter) & vbCrLf, AAFServerKey), Fzg(FZIndex).FMS)
                            If SendeFMS > 0 Then UpstreamAAFSendData(Encrypt(Fzg(FZIndex).FahrzeugClass2String(Fzg(FZIndex), Delimiter) & vbCrLf, AAFUpstreamServerKey))

                            FMScollKomplett = True
                            Exit For
                        End If
                    End If
                End If
            Next

            ' For a known FMScoll entry the flag is set afresh: True when the report is not newer,
            ' False when it is. A newer report is therefore sent again below even if an Fzg entry
            ' was already sent. A new identifier keeps the flag from the Fzg loop and is added as
            ' a fresh entry.
            If FMScoll.Contains(FMS) Then
                FZs = FMScoll.Item(FMS)
                FMScollKomplett = True
                If Zeit.Subtract(FZs.ZeitStatus).TotalSeconds > 0 Then
                    FMScollKomplett = False
                    'Neuer Zeitstempel
                    FZs.Status = Status
                    FZs.ZeitStatus = Zeit

                    If Status = 1 Then FZs.Status1Zeit = Zeit
                    If Status = 2 Then FZs.Status2Zeit = Zeit
                    If Status = 3 Then FZs.Status3Zeit = Zeit
                    If Status = 4 Then FZs.Status4Zeit = Zeit
                    If Status = 6 Then FZs.Status6Zeit = Zeit
                    If Status = 7 Then FZs.Status7Zeit = Zeit
                    If Status = 8 Then FZs.Status8Zeit = Zeit

                    FMScoll.Remove(FMS)
                    FMScoll.Add(FZs, FMS)
                End If
            Else
                FZs.FMS = FMS
                FZs.Status = Status
                FZs.ZeitStatus = Zeit
                If Status = 1 Then FZs.Status1Zeit = Zeit
                If Status = 2 Then FZs.Status2Zeit = Zeit
                If Status = 3 Then FZs.Status3Zeit = Zeit
                If Status = 4 Then FZs.Status4Zeit = Zeit
                If Status = 6 Then FZs.Status6Zeit = Zeit
                If Status = 7 Then FZs.Status7Zeit = Zeit
                If Status = 8 Then FZs.Status8Zeit = Zeit

                FMScoll.Add(FZs, FMS)
            End If

            'Versenden
            If FMScollKomplett = False And (Status < 5 Or Status = 6 Or Status = 7 Or Status = 8) Then
                'Übertragen
                If SendeFMS > 0 AndAlso AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 Then sAAF.SendToAllClientsFiltered(Encrypt(FZs.FahrzeugClass2String(FZs, Delimiter) & vbCrLf, AAFServerKey), FZs.FMS)
                If SendeFMS > 0 Then UpstreamAAFSendData(Encrypt(FZs.FahrzeugClass2String(FZs, Delimiter) & vbCrLf, AAFUpstreamServerKey))
            End If
            ' Any exception, including one from saving, is logged; a report can be partly
            ' applied.
            SaveFzgStatus()
        Catch ex As Exception
            ErrLogWrite("SetStatus:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Stamps the position with the current time by passing Now to the overload that takes a time.
    ''' </summary>
    Private Sub SetPositionToAll(ByVal FMS As String, ByVal Location As PointF)
        SetPositionToAll(FMS, Location, Now)
    End Sub

End Class
