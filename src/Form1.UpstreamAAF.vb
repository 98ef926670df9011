' Keeps a TCP link to an upstream server whose protocol is one encrypted text record per
' CRLF-terminated line, and also imports XML files from a folder. UpstreamAAFConnectToServer
' starts an asynchronous connect. Its callback starts a read loop, announces the client ID and
' updates the status text. Each received chunk is marshalled to the UI thread for
' UpstreamAAFUpdateHistory, which rebuilds whole lines across chunks, decrypts them, applies
' ":FZ:" status records through SetStatusAll and stores ":FP:" position records in FMScoll. All
' methods share the single UpstrTCl client, and most failures set it to Nothing so that the next
' connect attempt builds a new one.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs on a callback thread when the connect started in UpstreamAAFConnectToServer finishes;
    ''' EndConnect throws if the connect failed, which leads to the handler below.
    ''' </summary>
    Public Sub UpstreamAAFConnectCallback(ByVal ar As IAsyncResult)
        Try
            UpstrTCl.EndConnect(ar)
            ' ReDim gives ReceiveBufferSize + 1 elements, so the buffer holds a full read of
            ' ReceiveBufferSize bytes; the same buffer is reused by every read of the loop that
            ' UpstreamAAFReceiveMessage rearms.
            ReDim UpstrDataCl(UpstrTCl.ReceiveBufferSize)
            UpstrTCl.GetStream.BeginRead(UpstrDataCl, 0, UpstrTCl.ReceiveBufferSize, New AsyncCallback(AddressOf UpstreamAAFReceiveMessage), Nothing)
            UpstreamAAFServerConnectTime = Now
            UpstreamAAFServerStatus = 1
            ' The ID line is sent only when a UID is configured; like every outgoing record it is
            ' the tag, Delimiter and value plus CRLF, encrypted with the upstream key.
            If AAFUpstreamUID <> "" Then
                Dim s As String = ":ID:" & Delimiter & AAFUpstreamUID
                UpstreamAAFSendData(Encrypt(s & vbCrLf, AAFUpstreamServerKey))
            End If
            StatusUpstrAAF(UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & UpstreamAAFcount.ToString & " seit " & UpstreamAAFServerConnectTime.ToString("dd.MM. HH:mm") & "]")
        Catch ex As Exception
            ErrLogWrite("UpstrTClConn - getr2:" & ex.ToString)
            StatusUpstrAAF("Verbindungsfehler! " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
            ' Closing and clearing the client lets the next UpstreamAAFConnectToServer call create
            ' a new TcpClient, since it connects only while UpstrTCl is Nothing.
            UpstrTCl.Close()
            UpstrTCl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' A blank address or a port outside 1 to 65535 returns without changing any state. The method
    ''' returns before the connect outcome is known, and UpstreamAAFConnectCallback handles success
    ''' or failure.
    ''' </summary>
    Public Sub UpstreamAAFConnectToServer(ByVal IPAddr As String, ByVal Port As Integer)
        If IPAddr.Trim = "" Or Port < 1 Or Port > (65535) Then
            Exit Sub
        End If
        ' The chunk counter is reset even when a client already exists and no new connect is
        ' started.
        UpstreamAAFcount = 0
        If UpstrTCl Is Nothing Then
            UpstrTCl = New TcpClient()
            Try
                ' The one-second send timeout bounds the synchronous writes in
                ' UpstreamAAFSendData.
                UpstrTCl.SendTimeout = 1000
                StatusUpstrAAF("Verbinde zu " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
                UpstrTCl.BeginConnect(IPAddr, Port, New AsyncCallback(AddressOf UpstreamAAFConnectCallback), UpstrTCl)
            Catch ex As Exception
                ErrLogWrite("UpstrTClConn - getr:" & ex.ToString)
                StatusUpstrAAF("Verbindungsfehler! " & UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & Now.ToString("dd.MM. HH:mm") & "]")
                UpstrTCl = Nothing
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Writes an already encrypted message synchronously on the caller's thread. Nothing is sent,
    ''' and no error is raised, when there is no client or it is not connected. A failed write drops
    ''' the client reference so that a later connect starts fresh.
    ''' </summary>
    Public Sub UpstreamAAFSendData(ByVal Message As String)
        Try
            If Not (UpstrTCl Is Nothing) Then
                If UpstrTCl.Connected Then
                    ' Encoding.Default is also the encoding the receive side uses to turn bytes
                    ' back into text.
                    Dim bData() As Byte = Encoding.Default.GetBytes(Message)
                    UpstrTCl.GetStream.Write(bData, 0, bData.Length)
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTClSendData:" & ex.ToString)
            UpstrTCl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a callback thread for each completed read. The chunk is decoded into a string before
    ''' Invoke, and the next read is armed only after the UI thread has handled it, so only one read
    ''' is pending at a time and chunks are processed in arrival order.
    ''' </summary>
    Private Sub UpstreamAAFReceiveMessage(ByVal ar As IAsyncResult)
        Dim args(0) As Object
        Dim bc As Integer
        Try
            bc = UpstrTCl.GetStream.EndRead(ar)
            ' Zero bytes means the remote side closed the stream. The client is closed and cleared,
            ' so the connect routine creates a new one.
            If bc < 1 Then
                UpstrTCl.Close()
                UpstrTCl = Nothing
                Exit Sub
            End If
            args(0) = Encoding.Default.GetString(UpstrDataCl, 0, bc)
            ' Invoke blocks until UpstreamAAFUpdateHistory has run on the UI thread, which owns
            ' the form controls it updates.
            Me.Invoke(New delUpstreamAAFUpdateHistory(AddressOf UpstreamAAFUpdateHistory), args)
            UpstrTCl.GetStream.BeginRead(UpstrDataCl, 0, UpstrTCl.ReceiveBufferSize, New AsyncCallback(AddressOf UpstreamAAFReceiveMessage), Nothing)
        Catch ex As Exception
            ' Any exception ends the receive loop, because no further read is started.
            UpstrTCl = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Receives one raw chunk, which may hold several records or only part of one. UpstrTClReceive
    ''' carries an unfinished line from one chunk to the next, so a record split across reads is
    ''' decoded only after its CRLF arrives.
    ''' </summary>
    Public Sub UpstreamAAFUpdateHistory(ByVal str As String)
        Try
            Dim kText() As String  ' - Recovered strings go into this array
            UpstrTClReceive = UpstrTClReceive & str
            ' Counts chunks, not records; the count appears in the status text.
            Me.UpstreamAAFcount += 1
            kText = Split(UpstrTClReceive, vbCrLf)

            ' Without a trailing CRLF the last split element is incomplete. For "A" CRLF "B" the
            ' array is {"A","B"}: "B" is kept for the next chunk and only "A" is processed.
            If Not UpstrTClReceive.EndsWith(vbCrLf) Then
                UpstrTClReceive = kText(UBound(kText))
                For g = LBound(kText) To UBound(kText) - 1
                    kText(g) = Decrypt(kText(g), AAFUpstreamServerKey)
                    If kText(g).StartsWith(":FZ:") Then
                        'FZ String empfangen, zu FZliste hinzufügen
                        Dim helpFZ As New FahrzeugClass
                        helpFZ = helpFZ.String2FahrzeugClass(kText(g), Delimiter)
                        ' False stops SetStatusAll from sending the record back to the upstream
                        ' server it came from.
                        SetStatusAll(helpFZ.FMS, helpFZ.Status, helpFZ.ZeitStatus, helpFZ.Status1Zeit, helpFZ.Status2Zeit, helpFZ.Status3Zeit, helpFZ.Status4Zeit, helpFZ.Status7Zeit, helpFZ.Status8Zeit, False)
                    End If
                    ' A position record holds the tag, FMS, X, Y and an optional binary timestamp,
                    ' separated by Delimiter.
                    If kText(g).StartsWith(":FP:") Then
                        If LocalPort > 0 Then
                            'FP String empfangen, zu AAFServer weiterleiten
                            If sAAF.ClientCount > 0 Then
                                sAAF.SendToAllClients(Encrypt(kText(g) & vbCrLf, AAFServerKey))
                            End If
                        End If
                        'und ins fmscoll eintragen (gleiche logik wie fzliste)
                        Dim lFMS As String = ""
                        Dim lPosX As Single = 0
                        Dim lPosY As Single = 0
                        Dim s() As String = Split(kText(g), Delimiter)
                        If UBound(s) >= 3 Then
                            lFMS = s(1)
                            ' Val accepts only a period as decimal separator, so "8,123" becomes
                            ' "8.123" and parses as 8.123; left unchanged, Val would stop at the
                            ' comma and return 8.
                            lPosX = Val(s(2).Replace(",", "."))
                            lPosY = Val(s(3).Replace(",", "."))
                            ' Records with an X or Y of exactly zero, or with a blank FMS, are not
                            ' stored, although they have already been forwarded above.
                            If Not lPosX = 0 And Not lPosY = 0 And Not (lFMS.Trim = "") Then
                                Dim lFzg As New FahrzeugClass
                                lFzg.FMS = lFMS
                                ' An existing entry is taken out and put back with the new
                                ' position, so its status fields are kept; a new entry carries
                                ' only FMS and position. Removing first is needed because Add
                                ' throws when the key is already present.
                                If FMScoll.Contains(lFMS) And Not lPosX = 0 And Not lPosY = 0 Then
                                    lFzg = FMScoll.Item(lFMS)
                                    FMScoll.Remove(lFMS)
                                End If
                                lFzg.Position.X = lPosX
                                lFzg.Position.Y = lPosY
                                lFzg.ZeitPosition = Now
                                ' A nonzero fifth field is read as a DateTime in Date.ToBinary
                                ' form and replaces the local receipt time; a missing or zero
                                ' field keeps Now.
                                If UBound(s) >= 4 Then
                                    If Val(s(4)) <> 0.0 Then
                                        lFzg.ZeitPosition = Date.FromBinary(Val(s(4)))
                                    End If
                                End If
                                FMScoll.Add(lFzg, lFMS)
                            End If
                        End If
                    End If
                Next
            Else
                ' Here the text ends with CRLF, so nothing is carried over. Split yields a
                ' trailing empty element, e.g. "A" CRLF "B" CRLF gives {"A","B",""}, and the loop
                ' below passes that element through Decrypt as well.
                UpstrTClReceive = ""
                For g = LBound(kText) To UBound(kText)
                    kText(g) = Decrypt(kText(g), AAFUpstreamServerKey)
                    If kText(g).StartsWith(":FZ:") Then
                        'FZ String empfangen, zu FZliste hinzufügen
                        Dim helpFZ As New FahrzeugClass
                        helpFZ = helpFZ.String2FahrzeugClass(kText(g), Delimiter)
                        SetStatusAll(helpFZ.FMS, helpFZ.Status, helpFZ.ZeitStatus, helpFZ.Status1Zeit, helpFZ.Status2Zeit, helpFZ.Status3Zeit, helpFZ.Status4Zeit, helpFZ.Status7Zeit, helpFZ.Status8Zeit, False)
                    End If
                    If kText(g).StartsWith(":FP:") Then
                        'FP String empfangen, zu AAFServer weiterleiten
                        If LocalPort > 0 Then
                            'FP String empfangen, zu AAFServer weiterleiten
                            If sAAF.ClientCount > 0 Then
                                sAAF.SendToAllClients(Encrypt(kText(g) & vbCrLf, AAFServerKey))
                            End If
                        End If
                        'und ins fmscoll eintragen (gleiche logik wie fzliste)
                        Dim lFMS As String = ""
                        Dim lPosX As Single = 0
                        Dim lPosY As Single = 0
                        Dim s() As String = Split(kText(g), Delimiter)
                        If UBound(s) >= 3 Then
                            lFMS = s(1)
                            lPosX = Val(s(2).Replace(",", "."))
                            lPosY = Val(s(3).Replace(",", "."))
                            If Not lPosX = 0 And Not lPosY = 0 And Not (lFMS.Trim = "") Then
                                Dim lFzg As New FahrzeugClass
                                lFzg.FMS = lFMS
                                If FMScoll.Contains(lFMS) And Not lPosX = 0 And Not lPosY = 0 Then
                                    lFzg = FMScoll.Item(lFMS)
                                    FMScoll.Remove(lFMS)
                                End If
                                lFzg.Position.X = lPosX
                                lFzg.Position.Y = lPosY
                                lFzg.ZeitPosition = Now
                                If UBound(s) >= 4 Then
                                    If Not Val(s(4)) = 0.0 Then lFzg.ZeitPosition = Date.FromBinary(Val(s(4)))
                                End If
                                FMScoll.Add(lFzg, lFMS)
                            End If
                        End If
                    End If
                Next
            End If
            ' DoEvents lets pending UI messages run before the status text is refreshed.
            Application.DoEvents()
            StatusUpstrAAF(UpstreamAAFServerAddr & ":" & UpstreamAAFServerPort.ToString & " [" & UpstreamAAFcount.ToString & " seit " & UpstreamAAFServerConnectTime.ToString("dd.MM. HH:mm") & "]")
        Catch ex As Exception
            ErrLogWrite("UpstreamAAFUpdateHistory:" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Errors while closing are ignored; the reference is cleared only when Close succeeds.
    ''' </summary>
    Private Sub UpstreamAAFDisconnectFromServer()
        Try
            If Not (UpstrTCl Is Nothing) Then
                UpstrTCl.Close()
                UpstrTCl = Nothing
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Merges one vehicle's status into both the Fzg array and the keyed FMScoll, then forwards the
    ''' merged record to local clients and upstream when configured. A stored time is replaced only
    ''' by one that is the same or newer, so a late or repeated record cannot roll back a status.
    ''' </summary>
    Public Sub SetStatusAll(ByVal FMS As String, ByVal Status As Integer, ByVal Zeit As Date, ByVal S1Zeit As Date, ByVal S2Zeit As Date, ByVal S3Zeit As Date, ByVal S4Zeit As Date, ByVal S7Zeit As Date, ByVal S8Zeit As Date, Optional ByVal SendeZuUpstreamAAF As Boolean = True)
        ' Only statuses 1 to 4 and 6 to 8 are handled; 5, 0 or 9, for example, return at once with
        ' no change.
        If Status < 1 Or Status = 5 Or Status > 8 Then Exit Sub
        Try
            StatusLetzterTimestamp = Now
            ' A 7-digit number between 2000000 and 9000000, for example "2345678", that is not
            ' itself a key is looked up among the ISSIs of FMS.csv and replaced by that vehicle's FMS.
            If (FMS.Length = 7) And (Val(FMS) > 2000000) And (Val(FMS) < 9000000) Then
                If Not (FMSColl.Contains(FMS)) Then
                    FMS = EMtoFMS2(FMS)
                    For Each lFzge As FahrzeugClass In FMSColl
                        If (lFzge.ISSI1 = FMS) Or (lFzge.ISSI2 = FMS) Or (lFzge.ISSI3 = FMS) Then
                            FMS = lFzge.FMS
                            Exit For
                        End If
                    Next
                End If
            End If
            ' lFzg ends up as the FMScoll entry, either updated or newly filled, and is the record
            ' forwarded at the end.
            Dim lFzg As New FahrzeugClass
            For g = LBound(Fzg) To UBound(Fzg)
                If Not (Fzg(g) Is Nothing) Then
                    If (Fzg(g).FMS = FMS) Then
                        ' Status and its time change only if Zeit is not older than the stored
                        ' time; a Zeit of 10:05 over a stored 10:07 is ignored.
                        If Zeit.Subtract(Fzg(g).ZeitStatus).TotalSeconds >= 0 Then
                            Fzg(g).Status = Status
                            Fzg(g).ZeitStatus = Zeit
                        End If
                        ' In the array a per-status time must also be less than 24 hours old to be
                        ' copied in; the FMScoll update below applies only the newer-or-equal
                        ' rule.
                        If ((Now.Subtract(S1Zeit).TotalHours < 24) And (S1Zeit.Subtract(Fzg(g).Status1Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status1Zeit = S1Zeit
                        End If
                        If ((Now.Subtract(S2Zeit).TotalHours < 24) And (S2Zeit.Subtract(Fzg(g).Status2Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status2Zeit = S2Zeit
                        End If
                        If ((Now.Subtract(S3Zeit).TotalHours < 24) And (S3Zeit.Subtract(Fzg(g).Status3Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status3Zeit = S3Zeit
                        End If
                        If ((Now.Subtract(S4Zeit).TotalHours < 24) And (S4Zeit.Subtract(Fzg(g).Status4Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status4Zeit = S4Zeit
                        End If
                        If ((Now.Subtract(S7Zeit).TotalHours < 24) And (S7Zeit.Subtract(Fzg(g).Status7Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status7Zeit = S7Zeit
                        End If
                        If ((Now.Subtract(S8Zeit).TotalHours < 24) And (S8Zeit.Subtract(Fzg(g).Status8Zeit).TotalSeconds >= 0)) Then
                            Fzg(g).Status8Zeit = S8Zeit
                        End If
                    End If
                End If
            Next
            If (FMScoll.Contains(FMS)) Then
                lFzg = FMScoll.Item(FMS)
                If Zeit.Subtract(lFzg.ZeitStatus).TotalSeconds >= 0 Then
                    lFzg.Status = Status
                    lFzg.ZeitStatus = Zeit
                End If
                If S1Zeit.Subtract(lFzg.Status1Zeit).TotalSeconds >= 0 Then lFzg.Status1Zeit = S1Zeit
                If S2Zeit.Subtract(lFzg.Status2Zeit).TotalSeconds >= 0 Then lFzg.Status2Zeit = S2Zeit
                If S3Zeit.Subtract(lFzg.Status3Zeit).TotalSeconds >= 0 Then lFzg.Status3Zeit = S3Zeit
                If S4Zeit.Subtract(lFzg.Status4Zeit).TotalSeconds >= 0 Then lFzg.Status4Zeit = S4Zeit
                If S7Zeit.Subtract(lFzg.Status7Zeit).TotalSeconds >= 0 Then lFzg.Status7Zeit = S7Zeit
                If S8Zeit.Subtract(lFzg.Status8Zeit).TotalSeconds >= 0 Then lFzg.Status8Zeit = S8Zeit
                ' Remove and Add keep the key pointing at the updated object; the entry moves to
                ' the end of the collection.
                FMScoll.Remove(FMS)
                FMScoll.Add(lFzg, FMS)
            Else
                lFzg.FMS = FMS
                lFzg.Status = Status
                lFzg.ZeitStatus = Zeit
                lFzg.Status1Zeit = S1Zeit
                lFzg.Status2Zeit = S2Zeit
                lFzg.Status3Zeit = S3Zeit
                lFzg.Status4Zeit = S4Zeit
                lFzg.Status7Zeit = S7Zeit
                lFzg.Status8Zeit = S8Zeit
                FMScoll.Add(lFzg, FMS)
            End If
            ' Forwarding to the local server needs SendeFMS and LocalPort above zero and at least
            ' one client, and the send is filtered by the vehicle's FMS.
            If SendeFMS > 0 Then
                If LocalPort > 0 Then
                    'FZ String empfangen, zu AAFServer weiterleiten
                    If sAAF.ClientCount > 0 Then
                        sAAF.SendToAllClientsFiltered(Encrypt(lFzg.FahrzeugClass2String(lFzg, Delimiter) & vbCrLf, AAFServerKey), lFzg.FMS)
                    End If
                End If
            End If
            ' Records that came from upstream arrive with SendeZuUpstreamAAF set to False and are
            ' not echoed back.
            If SendeFMS > 0 And SendeZuUpstreamAAF Then
                UpstreamAAFSendData(Encrypt(lFzg.FahrzeugClass2String(lFzg, Delimiter) & vbCrLf, AAFUpstreamServerKey))
            End If
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Processes every *.xml file in the folder, which defaults to the XML subfolder of the current
    ''' directory and gets a trailing backslash if it lacks one; a missing folder does nothing.
    ''' </summary>
    Private Sub LadeXMLdaten(Optional Verz As String = "")
        If Verz = "" Then
            Verz = My.Computer.FileSystem.CurrentDirectory & "\XML\"
        End If
        If Not Verz.EndsWith("\") Then Verz = Verz & "\"
        If Not My.Computer.FileSystem.DirectoryExists(Verz) Then Exit Sub

        Dim DInfo As New IO.DirectoryInfo(Verz)
        Dim sFileList() As IO.FileInfo = DInfo.GetFiles("*.xml")
        Dim UVupdate As Boolean = False

        ' ProcXMLFromFile deletes each file after handling it, so a later call sees only new files
        ' or files that failed.
        For Each sFile As IO.FileInfo In sFileList
            ProcXMLFromFile(sFile.FullName)
            Application.DoEvents()
            UVupdate = True
        Next

        ' The list view is refreshed once after the loop, and only if at least one file was found.
        If UVupdate Then UpdateListView()
    End Sub

    ''' <summary>
    ''' Reads the whole file, passes XML content to ProcXML with the given source tag, then deletes
    ''' the file. A FileNotFoundException, such as for a file removed after the folder was listed,
    ''' is ignored without logging.
    ''' </summary>
    Private Sub ProcXMLFromFile(ByVal FileName As String, Optional dSource As String = "ftp")
        Try
            ' True lets the reader detect a byte order mark and otherwise use Encoding.Default.
            Dim SR As New StreamReader(FileName, Encoding.Default, True)
            Dim XMLinhalt As String = SR.ReadToEnd()
            SR.Close()
            ' Content of 50 characters or fewer, or without an XML declaration, is not parsed, but
            ' the file is still deleted.
            If (XMLinhalt.Length > 50) AndAlso (XMLinhalt.Contains("<?xml")) Then
                'XML Content
                ProcXML(XMLinhalt, dSource)
            End If
            Application.DoEvents()
            ' If ProcXML throws, this delete is skipped and the error is logged, so the file stays
            ' in place and is read again on the next scan.
            My.Computer.FileSystem.DeleteFile(FileName)
        Catch ex As FileNotFoundException
            'existiert nicht, kein zugriff, whatever
        Catch ex As Exception
            ErrLogWrite("ProcXMLFromFile:" & ex.ToString)
        End Try
    End Sub

End Class
