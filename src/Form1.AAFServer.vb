' Relays vehicle positions, vehicle status, active incidents and ":TC:" data between the encrypted
' AAF TCP clients, an optional upstream server and the form's shared collections. Incoming AAF
' chunks are split into lines, decrypted with AAFServerKey and dispatched by their leading tag.
' Most tags update FMScoll or EinsatzAkt and re-broadcast the result to connected clients. A newly
' connected client first gets a snapshot of in-use devices, the active incident and every recent
' status and position. A WebSocket server answers the upgrade handshake, and helpers build
' WebSocket frames; a timer keeps the upstream, master, TC and SSL client connections alive.
Imports System.Globalization
Imports System.Security.Cryptography.X509Certificates
Imports System.Threading
Imports System.Xml.Serialization
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Rebar
Imports System.Text
Imports System.Security.Cryptography
Imports System.Net.Sockets
Imports EVA_Server.TCPsck
Imports System.Web.Script.Serialization
Imports EVA_Server.ModGlobals

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Positionsdaten"
    '*******************************Fahrzeugdaten alle Debug************
    Private Sub SetPositionToAll(FMS As String, Location As PointF, Zeit As Date) 'alleDEBUG
        ' A coordinate of exactly zero means "no fix", so the update is dropped if either
        ' coordinate is zero.
        If Location.X = 0 Or Location.Y = 0 Then
            Exit Sub
        End If
        Try
            Dim updated As Boolean = False
            Dim myFahrzeug As New FahrzeugClass

            ' FMScoll is keyed by the FMS string. An existing vehicle only counts as updated when
            ' its position really changed, so repeated identical fixes are not re-broadcast.
            If FMScoll.Contains(FMS) Then
                myFahrzeug = FMScoll(FMS)
                If Not myFahrzeug.Position = Location Then
                    myFahrzeug.Position = Location
                    myFahrzeug.ZeitPosition = Zeit
                    updated = True
                End If
            Else
                myFahrzeug.FMS = FMS
                myFahrzeug.Position = Location
                myFahrzeug.ZeitPosition = Zeit
                ' Unknown vehicles are added with the given position and time and always count as
                ' updated.
                FMScoll.Add(myFahrzeug, FMS)
                updated = True
            End If

            If updated AndAlso AAFLocalPort > 0 AndAlso sAAF.ClientCount > 0 And Not Location.X = 0 And Not Location.Y = 0 Then
                ' Coordinates are written with en-US culture and six decimals so the decimal
                ' separator is always a dot; the time is sent as Date.ToBinary, which the ":FP:"
                ' receiver turns back with Date.FromBinary. The FMS is also passed as the filter
                ' argument of the broadcast.
                sAAF.SendToAllClientsFiltered(Encrypt(":FP:" & Delimiter & FMS & Delimiter & Location.X.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Location.Y.ToString("0.000000", New CultureInfo("en-US")) & Delimiter & Zeit.ToBinary.ToString & Delimiter & Chr(13) & Chr(10), AAFServerKey), FMS)
            End If

        Catch ex As Exception
            ErrLogWrite("SetPositionToAll:" & ex.ToString)
        End Try

    End Sub


#End Region
#Region "AAFTCPServer"


    Private Sub slisAAF(port As Integer) Handles sAAF.Listening

    End Sub
    Private Sub scloAAF() Handles sAAF.Closed

    End Sub
    Private Sub sconAAF(mess As String) Handles sAAF.ClientConnected
        Dim i As Integer
        Dim Verwendet As String
        Dim MyTime As Date
        Try
            'Alle Fahrzeug Positionen und Status schicken
            Dim sAge As Integer = 12 * 60 * 60
            ' Every new client starts with an empty FMS and the default regular expression, until
            ' an ":ID:" message assigns its own.
            sAAF.SetClientRegEx(mess, "", DefaultRegEx)
            Verwendet = ""
            ' Only the slots 1 to 4 of TCgeraet with an Idx above zero are listed; if none is in
            ' use, no ":KA:" line is sent.
            For i = 1 To 4
                If TCgeraet(i).Idx > 0 Then
                    Verwendet = Verwendet & Delimiter & TCgeraet(i).ToString
                End If
            Next
            If Not Verwendet = "" Then sAAF.SendToClient_byIPPort(mess, Encrypt(":KA:" & Delimiter & Now.ToString(New CultureInfo("de-DE")) & Verwendet & Chr(13) & Chr(10), AAFServerKey))

            ' The active incident is replayed to the new client only while one is active and
            ' AAFanALLE is enabled.
            If EinsatzAkt.Aktiv = 1 And AAFanALLE > 0 Then
                sAAF.SendToClient_byIPPort(mess, Encrypt(EinsatzAkt.EinsatzClass2String(EinsatzAkt, Delimiter) & Chr(13) & Chr(10), AAFServerKey))
            End If

            For Each myFahrzeug As FahrzeugClass In FMScoll
                ' Age limit per vehicle: FMS starting with "D" get half of StatusMaxAlter, others
                ' all of it, and status 2 or 6 overrides both with seven days (604800 s). Example:
                ' StatusMaxAlter 3600, "D12" in status 3 gets 1800 s; the same vehicle in status 6
                ' gets 604800 s.
                If myFahrzeug.FMS.StartsWith("D") Then
                    sAge = StatusMaxAlter / 2
                Else
                    sAge = StatusMaxAlter
                End If
                If myFahrzeug.Status = 2 Or myFahrzeug.Status = 6 Then
                    sAge = 7 * 24 * 60 * 60
                End If
                MyTime = Now
                ' Only statuses younger than that limit are sent, so stale statuses do not reach
                ' the new client.
                If MyTime.Subtract(myFahrzeug.ZeitStatus).TotalSeconds < sAge Then
                    sAAF.SendToClient_byIPPort(mess, Encrypt(myFahrzeug.FahrzeugClass2String(myFahrzeug, Delimiter) & Chr(13) & Chr(10), AAFServerKey))
                End If

                ' Positions are replayed only when both coordinates are non-zero and the fix is
                ' younger than PosMaxAlter seconds.
                If Not myFahrzeug.Position.X = 0 And Not myFahrzeug.Position.Y = 0 Then
                    MyTime = Now
                    If MyTime.Subtract(myFahrzeug.ZeitPosition).TotalSeconds < PosMaxAlter Then
                        sAAF.SendToClient_byIPPort(mess, Encrypt(myFahrzeug.FahrzeugPos2String(myFahrzeug, Delimiter) & Chr(13) & Chr(10), AAFServerKey))

                    End If
                End If

            Next
            UpdateClientListView()

        Catch ex As Exception
            ErrLogWrite("sconAAF:" & ex.ToString)
        End Try
    End Sub
    Private Sub sdisAAF(Mess As String) Handles sAAF.ClientDisconnected
        ' Drops the buffered partial data of the disconnected client, so leftover bytes of a
        ' closed connection are not kept in RecDataOffenAAF.
        RecDataOffenAAF.Remove(Mess)
    End Sub

    ''' <summary>
    ''' Per-client buffer of received text that has not yet formed a complete line, keyed by client
    ''' and handed to ClientLines with each new chunk.
    ''' </summary>
    Private RecDataOffenAAF As New Dictionary(Of String, String)

    ''' <summary>
    ''' A chunk can hold several lines, each encrypted with its own key character: they are
    ''' handled one by one.
    ''' </summary>
    Private Sub sdataAAFLines(ByVal Data As String) Handles sAAF.ClientDataReceived
        Dim IPPort As String = ""
        ' ClientLines fills IPPort by reference, and each complete line is rebuilt as
        ' "IPPort>line" with CRLF, the format that sdataAAF splits again.
        For Each l As String In ClientLines(Data, RecDataOffenAAF, IPPort)
            sdataAAF(IPPort & ">" & l & vbCrLf)
        Next
    End Sub

    Private Sub sdataAAF(Data As String)
        Dim myIP As String
        Dim myData As String
        Try
            If Data.Contains(">") Then

                myData = Decrypt(Data.Substring(InStr(Data, ">")), AAFServerKey)
                myIP = Data.Substring(0, InStr(Data, ">") - 1)


                ' ":FP:" fields are tag, FMS, longitude, latitude and an optional binary time. FMS
                ' values shorter than two characters end the whole handler.
                If myData.StartsWith(":FP:") Then
                    Dim myFMS As String = ""
                    Dim myLONG As Single = 0
                    Dim myLAT As Single = 0
                    Dim RxArgs() As String = Split(myData, Delimiter)
                    If UBound(RxArgs) >= 3 Then
                        myFMS = RxArgs(1).Trim
                        If myFMS.Length < 2 Then Exit Sub

                        ' Val only reads a dot as the decimal separator, so commas are replaced
                        ' first; unparsable text gives 0.
                        myLONG = Val(RxArgs(2).Replace(",", "."))
                        myLAT = Val(RxArgs(3).Replace(",", "."))
                        ' An FMS containing "?" is a query, not an update: the longitude field is
                        ' read as a maximum age in seconds, and every stored position younger than
                        ' that is sent back to the asking client. Example: "?" with 3600 returns
                        ' all fixes of the last hour.
                        If myFMS.Contains("?") Then
                            For Each myFahrzeug As FahrzeugClass In FMScoll
                                If Not myFahrzeug.Position.X = 0 And Not myFahrzeug.Position.Y = 0 Then
                                    If Now.Subtract(myFahrzeug.ZeitPosition).TotalSeconds < myLONG Then
                                        sAAF.SendToClient_byIPPort(myIP, Encrypt(myFahrzeug.FahrzeugPos2String(myFahrzeug, Delimiter) & Chr(13) & Chr(10), AAFServerKey))

                                    End If
                                End If
                            Next
                        Else
                            ' Every matching entry of the Fzg array gets the new position, stamped
                            ' now unless a non-zero binary time is supplied.
                            For i As Integer = LBound(Fzg) To UBound(Fzg)
                                If Not Fzg(i) Is Nothing Then
                                    If Fzg(i).FMS = myFMS Then
                                        Fzg(i).Position.X = myLONG
                                        Fzg(i).Position.Y = myLAT
                                        Fzg(i).ZeitPosition = Now
                                        If UBound(RxArgs) >= 4 Then
                                            If Not Val(RxArgs(4)) = 0 Then
                                                Fzg(i).ZeitPosition = Date.FromBinary(Val(RxArgs(4)))
                                            End If
                                        End If
                                    End If
                                End If

                            Next
                            ' Only fixes with a latitude above -10 are stored in FMScoll and
                            ' forwarded; lower latitudes still update Fzg but go no further.
                            If myLAT > -10.0 And Not myFMS.Trim = "" Then 'änderung Testerkennung Position
                                Dim myFahrzeug As New FahrzeugClass
                                myFahrzeug.FMS = myFMS
                                If FMScoll.Contains(myFMS) Then
                                    myFahrzeug = FMScoll(myFMS)
                                    ' A Collection refuses a duplicate key, so the existing
                                    ' vehicle is removed and then added again under the same FMS
                                    ' after its position is updated.
                                    FMScoll.Remove(myFMS)
                                End If
                                myFahrzeug.Position.X = myLONG
                                myFahrzeug.Position.Y = myLAT
                                myFahrzeug.ZeitPosition = Now
                                If UBound(RxArgs) >= 4 Then
                                    If Not Val(RxArgs(4)) = 0 Then
                                        myFahrzeug.ZeitPosition = Date.FromBinary(Val(RxArgs(4)))
                                    End If
                                End If

                                FMScoll.Add(myFahrzeug, myFMS)
                                ' The updated position is broadcast to all AAF clients without
                                ' filtering, and, when SendeFMS is set, also re-encrypted with the
                                ' upstream key and sent upstream.
                                If LocalPort > 0 Then
                                    If sAAF.ClientCount > 0 Then
                                        sAAF.SendToAllClients(Encrypt(myFahrzeug.FahrzeugPos2String(myFahrzeug, Delimiter) & Chr(13) & Chr(10), AAFServerKey))
                                    End If
                                End If
                                If SendeFMS > 0 Then
                                    UpstreamAAFSendData(Encrypt(myFahrzeug.FahrzeugPos2String(myFahrzeug, Delimiter) & Chr(13) & Chr(10), AAFUpstreamServerKey))
                                End If

                            End If
                        End If
                    End If
                End If

                ' ":ID:" binds a client to an FMS: the second field selects that FMS's regular
                ' expression from dictRegEx.
                If myData.StartsWith(":ID:") Then
                    If myData.Contains(Delimiter) Then
                        Dim myFMS As String = ""
                        Dim myRegEx As String = DefaultRegEx
                        myFMS = Split(myData, Delimiter)(1).Trim
                        ' TryGetValue sets the out value to Nothing when the key is missing, so
                        ' the default regular expression is assigned again.
                        If Not dictRegEx.TryGetValue(myFMS, myRegEx) Then myRegEx = DefaultRegEx
                        sAAF.SetClientRegEx(myIP, myFMS, myRegEx)
                        UpdateClientListView()
                    End If
                End If

                ' ":FZ:" fields are tag, FMS, status number and a time in de-DE format; an
                ' unparsable time falls back to now, and short FMS values end the handler.
                If myData.StartsWith(":FZ:") Then 'Status

                    Dim myFMS As String = ""
                    Dim myStatus As Integer = 0
                    Dim myZeit As Date = Now
                    Dim RxArgs() As String = Split(myData, Delimiter)
                    If UBound(RxArgs) >= 3 Then
                        myFMS = RxArgs(1).Trim
                        If myFMS.Length < 2 Then Exit Sub

                        myStatus = Val(RxArgs(2))
                        Try
                            myZeit = Date.Parse(RxArgs(3), New CultureInfo("de-DE"))
                        Catch
                            myZeit = Now
                        End Try
                        SetStatus(myFMS, myStatus, myZeit)

                    End If

                End If

                ' ":EC:" carries a new incident: the decrypted text is re-encrypted and sent to
                ' every client, including the sender, before EinsatzAkt is rebuilt from it.
                If myData.StartsWith(":EC:") Then 'Einsatz
                    If LocalPort > 0 Then
                        If sAAF.ClientCount > 0 Then
                            sAAF.SendToAllClients(Encrypt(myData, AAFServerKey))
                        End If
                    End If

                    EinsatzAkt = New EinsatzClass
                    With EinsatzAkt
                        .Aktiv = 1
                        .Zeit = Now
                    End With
                    EinsatzAkt = EinsatzAkt.String2EinsatzClass(myData, Delimiter)

                    ' While an incident is active, the automatic file check timer switches to the
                    ' XMLIntervallAktiv interval.
                    TimerAutoFileCheck.Interval = XMLIntervallAktiv

                End If

                If myData.StartsWith(":TC:") Then
                    ProcDataAAFTC(myData)
                End If

            End If
        Catch ex As Exception
            ErrLogWrite("AAFClientDataReceived:" & ex.ToString)

        End Try
    End Sub

    Private Sub sclcAAF() Handles sAAF.ClientListChange
        UpdateClientListView()

    End Sub



#End Region
#Region "AKTIV WEBSOCKET SENDEN"


#End Region
#Region "WEBSCOCKET"
    Private Sub slisWSS(port As Integer) Handles WSS.Listening
    End Sub

    Private Sub scloWSS() Handles WSS.Closed

    End Sub


    Private Sub sconWSS(ByVal Mess As String) Handles WSS.ClientConnected

    End Sub

    Private Sub sdisWSS(ByVal Mess As String) Handles WSS.ClientDisconnected


    End Sub

    Private Sub sdataWSS(ByVal Data As String) Handles WSS.ClientDataReceived
        Try
            Dim myIP As String

            Dim myData As String


            If Data.Contains(">") Then

                ' WebSocket data arrives as "IP:port>payload" in the same format as the AAF data,
                ' but it is not encrypted.
                myIP = Data.Substring(0, InStr(Data, ">") - 1)
                myData = Data.Substring(InStr(Data, ">"))

                ' An upgrade request is answered with the handshake: the client key is taken from
                ' the text after the first colon of its header line, the handshake's fixed GUID is
                ' appended, and the Base64 SHA-1 of that string becomes Sec-WebSocket-Accept. The
                ' empty line after the last header ends the response.
                If myData.Contains("Sec-WebSocket-Key:") Then
                    Dim skey As String = ""
                    Dim myParts() As String = Split(myData, vbCrLf)
                    For i As Integer = LBound(myParts) To UBound(myParts)
                        If myParts(i).StartsWith("Sec-WebSocket-Key:") Then
                            skey = myParts(i).Split(":")(1).Trim
                        End If
                    Next
                    skey = skey & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11"
                    skey = getSHA1Hash(skey)

                    Dim Wbskt As String = "HTTP/1.1 101 Switching Protocols" & vbCrLf
                    Wbskt = Wbskt & "Upgrade: websocket" & vbCrLf
                    Wbskt = Wbskt & "Connection: Upgrade" & vbCrLf
                    Wbskt = Wbskt & "Sec-WebSocket-Accept: " & skey & vbCrLf & vbCrLf
                    WSS.SendToClient_byIPPort(myIP, Wbskt)
                    ' The handshake chunk carries no message, so processing stops here; any other
                    ' data is parsed as a WebSocket frame.
                    Exit Sub
                End If

                Dim myMsg As New WSSMsgClass(myData)


            End If

        Catch ex As Exception
            ErrLogWrite("WSSClientDataReceived:" & ex.ToString)
        End Try
    End Sub

    Private Sub sclcWSS() Handles WSS.ClientListChange

    End Sub


    ''' <summary>
    ''' Hashes the ASCII bytes of the input with SHA-1 and returns the 20-byte digest as Base64 (28
    ''' characters), the form the WebSocket accept header expects.
    ''' </summary>
    Function getSHA1Hash(ByVal strToHash As String) As String

        Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)

        bytesToHash = sha1Obj.ComputeHash(bytesToHash)

        Return Convert.ToBase64String(bytesToHash)

    End Function

    ''' <summary>
    ''' Builds one unfragmented WebSocket frame from UTF-8 text. The first byte is 128 plus the
    ''' opcode, so the final-fragment bit is always set; Type 1 is text and any value outside 0 to
    ''' 15 falls back to 1.
    ''' </summary>
    Function WSSencodeMessage(message As String, Optional ByVal Type As Integer = 1, Optional ByVal Masked As Boolean = False) As Byte()
        'message bytes
        Dim byteMessage() As Byte = System.Text.Encoding.UTF8.GetBytes(message)
        If Type < 0 Or Type > 15 Then Type = 1

        'Necessary to add 2 bytes to the frame header. They indicate length of message
        Dim byteHeader(10) As Byte

        Dim maskLen As Integer = 0
        Dim maskBytes(4) As Byte

        If Masked Then
            maskLen = 4
            maskBytes(0) = Globalrandom.Next(1, 254)
            maskBytes(1) = Globalrandom.Next(1, 254)
            maskBytes(2) = Globalrandom.Next(1, 254)
            maskBytes(3) = Globalrandom.Next(1, 254)
            maskBytes(4) = Globalrandom.Next(1, 254)
        End If

        byteHeader(0) = CByte(128 + Type)

        Dim headerLen As Integer = 0

        ' Payload length encoding: up to 125 in byte 1 itself, 126 to 65535 as 126 followed by a
        ' two-byte big-endian length, larger as 127 followed by an eight-byte big-endian length.
        ' Example: 300 bytes give the header 129, 126, 1, 44, since 300 = 1 * 256 + 44.
        If byteMessage.Length <= 125 Then
            byteHeader(1) = byteMessage.Length
            ' Adding 128 sets the mask bit in the length byte.
            If Masked Then byteHeader(1) += CByte(128)
            headerLen = 2
        ElseIf byteMessage.Length >= 126 And byteMessage.Length <= 65535 Then
            byteHeader(1) = 126
            If Masked Then byteHeader(1) += CByte(128)
            Dim lengthHex As UInteger = CUInt(byteMessage.Length)
            byteHeader(2) = CByte(lengthHex >> 8 And 255)
            byteHeader(3) = CByte(lengthHex And 255)
            headerLen = 4
        Else
            byteHeader(1) = 127
            If Masked Then byteHeader(1) += CByte(128)
            Dim lengthHex As ULong = CULng(byteMessage.Length)
            byteHeader(2) = CByte(lengthHex >> 56 And 255)
            byteHeader(3) = CByte(lengthHex >> 48 And 255)
            byteHeader(4) = CByte(lengthHex >> 40 And 255)
            byteHeader(5) = CByte(lengthHex >> 32 And 255)
            byteHeader(6) = CByte(lengthHex >> 24 And 255)
            byteHeader(7) = CByte(lengthHex >> 16 And 255)
            byteHeader(8) = CByte(lengthHex >> 8 And 255)
            byteHeader(9) = CByte(lengthHex And 255)
            headerLen = 10
        End If

        ' The output holds header, optional four mask bytes and payload, in that order.
        Dim MessageOut((headerLen + byteMessage.Length + maskLen) - 1) As Byte
        Dim z As Integer = 0
        For i As Integer = 0 To headerLen - 1
            MessageOut(z) = byteHeader(i)
            z += 1
        Next
        If Masked Then
            For i As Integer = 0 To 3
                MessageOut(z) = maskBytes(i)
                z += 1
            Next
        End If
        'append the byte message to the header
        For i As Integer = 0 To byteMessage.Length - 1
            ' Each payload byte is XORed with the mask byte at i Mod 4; without masking all mask
            ' bytes stay zero, so the XOR leaves the payload unchanged.
            MessageOut(z) = CByte(byteMessage(i) Xor maskBytes(i Mod 4))
            z = z + 1
        Next

        Return MessageOut
    End Function

    ''' <summary>
    ''' Same framing as the text overload, but for bytes already encoded by the caller, for example
    ''' a binary frame with Type 2.
    ''' </summary>
    Public Function WSSencodeMessage(rawData() As Byte, Optional ByVal Type As Integer = 1, Optional ByVal Masked As Boolean = False) As Byte()
        If Type < 0 Or Type > 15 Then Type = 1

        'Necessary to add 2 bytes to the frame header. They indicate length of message
        Dim byteHeader(10) As Byte
        Dim maskLen As Integer = 0
        Dim maskBytes(4) As Byte

        If Masked Then
            maskLen = 4
            maskBytes(0) = Globalrandom.Next(1, 254)
            maskBytes(1) = Globalrandom.Next(1, 254)
            maskBytes(2) = Globalrandom.Next(1, 254)
            maskBytes(3) = Globalrandom.Next(1, 254)
            maskBytes(4) = Globalrandom.Next(1, 254)
        End If

        byteHeader(0) = CByte(128 + Type)

        Dim headerLen As Integer = 0

        If rawData.Length <= 125 Then
            byteHeader(1) = rawData.Length
            If Masked Then byteHeader(1) += CByte(128)
            headerLen = 2
        ElseIf rawData.Length >= 126 And rawData.Length <= 65535 Then
            byteHeader(1) = 126
            If Masked Then byteHeader(1) += CByte(128)
            Dim lengthHex As UInteger = CUInt(rawData.Length)
            byteHeader(2) = CByte(lengthHex >> 8 And 255)
            byteHeader(3) = CByte(lengthHex And 255)
            headerLen = 4
        Else
            byteHeader(1) = 127
            If Masked Then byteHeader(1) += CByte(128)
            Dim lengthHex As ULong = CULng(rawData.Length)
            byteHeader(2) = CByte(lengthHex >> 56 And 255)
            byteHeader(3) = CByte(lengthHex >> 48 And 255)
            byteHeader(4) = CByte(lengthHex >> 40 And 255)
            byteHeader(5) = CByte(lengthHex >> 32 And 255)
            byteHeader(6) = CByte(lengthHex >> 24 And 255)
            byteHeader(7) = CByte(lengthHex >> 16 And 255)
            byteHeader(8) = CByte(lengthHex >> 8 And 255)
            byteHeader(9) = CByte(lengthHex And 255)
            headerLen = 10
        End If

        Dim MessageOut((headerLen + rawData.Length + maskLen) - 1) As Byte
        Dim z As Integer = 0
        For i As Integer = 0 To headerLen - 1
            MessageOut(z) = byteHeader(i)
            z += 1
        Next
        If Masked Then
            For i As Integer = 0 To 3
                MessageOut(z) = maskBytes(i)
                z += 1
            Next
        End If
        'append the byte message to the header
        For i As Integer = 0 To rawData.Length - 1
            MessageOut(z) = CByte(rawData(i) Xor maskBytes(i Mod 4))
            z += 1
        Next

        Return MessageOut
    End Function

    ''' <summary>
    ''' Builds a ping frame: 137 is the final-fragment bit plus opcode 9. The text is cut to 100
    ''' characters so that, for single-byte characters, its length fits the one length byte.
    ''' </summary>
    Public Function WSSencodePing(message As String, Optional ByVal Masked As Boolean = False) As Byte()
        'message bytes
        If message.Length > 100 Then message = message.Substring(0, 100)
        Dim byteMessage() As Byte = System.Text.Encoding.UTF8.GetBytes(message)
        Dim maskLen As Integer = 0
        Dim maskBytes(4) As Byte

        If Masked Then maskLen = 4
        ' VB array bounds are inclusive, so this holds two header bytes, the mask bytes and the
        ' payload.
        Dim MessageOut(byteMessage.Length + 1 + maskLen) As Byte

        MessageOut(0) = 137
        MessageOut(1) = CByte(byteMessage.Length)
        If Masked Then MessageOut(1) += CByte(128)
        If Masked Then
            For i As Integer = 0 To 3
                MessageOut(2 + i) = maskBytes(i)
            Next
        End If

        'append the byte message to the header
        For i As Integer = 0 To byteMessage.Length - 1
            ' The payload is copied without XOR, and written after the mask bytes when masking is
            ' on.
            MessageOut(2 + i + maskLen) = byteMessage(i)
        Next

        Return MessageOut
    End Function

    ''' <summary>
    ''' Builds a pong frame, 138 being the final-fragment bit plus opcode 10, with the same
    ''' 100-character cut and layout as the ping.
    ''' </summary>
    Public Function WSSencodePong(message As String, Optional ByVal Masked As Boolean = False) As Byte()
        If message.Length > 100 Then message = message.Substring(0, 100)
        Dim maskLen As Integer = 0
        Dim maskBytes(4) As Byte

        If Masked Then
            maskLen = 4
            maskBytes(0) = Globalrandom.Next(1, 254)
            maskBytes(1) = Globalrandom.Next(1, 254)
            maskBytes(2) = Globalrandom.Next(1, 254)
            maskBytes(3) = Globalrandom.Next(1, 254)
            maskBytes(4) = Globalrandom.Next(1, 254)
        End If
        'message bytes
        Dim byteMessage() As Byte = System.Text.Encoding.UTF8.GetBytes(message)
        Dim MessageOut(byteMessage.Length + 1 + maskLen) As Byte

        MessageOut(0) = 138
        MessageOut(1) = CByte(byteMessage.Length)
        If Masked Then MessageOut(1) += CByte(128)
        If Masked Then
            For i As Integer = 0 To 3
                MessageOut(2 + i) = maskBytes(i)
            Next
        End If
        'append the byte message to the header
        For i As Integer = 0 To byteMessage.Length - 1
            MessageOut(2 + i + maskLen) = byteMessage(i)
        Next

        Return MessageOut
    End Function

#End Region
    Private Sub TimerUpstreamConn_Tick(sender As Object, e As EventArgs) Handles TimerUpstreamConn.Tick
        Try

            ' The upstream AAF connection is managed only with an address and a port above zero.
            If UpstreamAAFServerAddr.Trim <> "" And UpstreamAAFServerPort > 0 Then
                If UpstrTCl Is Nothing Then
                    ' With no client yet: mode 1 connects only while the upstream status is 0, any
                    ' higher mode always connects.
                    If UpstreamAAFServerPort > 1 And (UpstreamAAFServerMode > 1 Or UpstreamAAFServerMode = 1 And UpstreamAAFServerStatus = 0) Then
                        UpstreamAAFConnectToServer(UpstreamAAFServerAddr, UpstreamAAFServerPort)
                    End If
                Else
                    ' In mode 1 an established upstream connection is closed once it is older than
                    ' 30 seconds.
                    If UpstreamAAFServerMode = 1 And UpstreamAAFServerStatus > 0 Then
                        If Now.Subtract(UpstreamAAFServerConnectTime).TotalSeconds > 30 Then
                            UpstreamAAFDisconnectFromServer()
                        End If
                    End If
                    ' In modes above 1 a dropped connection is rebuilt, but at most once per 60
                    ' seconds after the last connect time.
                    If UpstreamAAFServerMode > 1 Then

                        If Not UpstrTCl.Connected Then
                            If Now.Subtract(UpstreamAAFServerConnectTime).TotalSeconds > 60 Then
                                If DebugMode Then DebugLogWrite("UpstreamAAF Disconnected. Reconnecting... ")
                                UpstreamAAFConnectToServer(UpstreamAAFServerAddr, UpstreamAAFServerPort)
                            End If
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnFMS:" & ex.ToString)
        End Try
        Try

            If MasterServerAdr <> "" And MasterServerPort > 0 And MasterServerUserName <> "" Then
                ' The first tick only creates the master client; connecting starts on a later
                ' tick, and each attempt resets the start time and MasterServerCount, so retries
                ' come at most once a minute.
                If MasterCl Is Nothing Then
                    MasterCl = New TCPClientAHK
                Else
                    If Not MasterCl.IsConnected Then
                        If Now.Subtract(MasterClConnectionStart).TotalSeconds > 60 Then
                            MasterClConnectionStart = Now
                            MasterServerCount = 0
                            MasterCl.Connect(MasterServerAdr, MasterServerPort)

                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnMasterServer:" & ex.ToString)
        End Try
        Try

            If TCServerAdr <> "" And TCServerPort > 0 Then
                ' TCServerSSL chooses between a plain and an SSL client; both follow the same
                ' create-first, connect-later pattern with a shared 60-second retry limit.
                If Not TCServerSSL Then
                    If TCCl Is Nothing Then
                        TCCl = New TCPClientAHK
                    Else
                        If Not TCCl.IsConnected Then
                            If Now.Subtract(TCClConnectionStart).TotalSeconds > 60 Then
                                TCClConnectionStart = Now
                                TCCl.Connect(TCServerAdr, TCServerPort)

                            End If
                        End If
                    End If
                Else
                    If TCClS Is Nothing Then
                        TCClS = New TCPClientSSL
                    Else
                        If Not TCClS.IsConnected Then
                            If Now.Subtract(TCClConnectionStart).TotalSeconds > 60 Then
                                TCClConnectionStart = Now
                                TCClS.Connect(TCServerAdr, TCServerPort)

                            End If
                        End If
                    End If
                End If


            End If

        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnTCServer:" & ex.ToString)
        End Try
        Try
            ' The Divera socket reconnects as at the start, at most once a minute.
            If SSLCLURL <> "" And SSLCLJWTURL <> "" AndAlso Not SSLCl.IsConnected AndAlso Now.Subtract(SSLClConnectionStart).TotalSeconds > 60 Then
                SSLClConnectionStart = Now
                SSLCl = New TCPClientSSL
                SSLCl.Connect(SSLCLURL, 443)
            End If
        Catch ex As Exception
            ErrLogWrite("UpstrTimerConnSSLCl:" & ex.ToString)
        End Try

    End Sub
End Class
