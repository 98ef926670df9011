' Parses delimiter-separated protocol packets, keeps them per EID in the Paket table, and
' maintains the client list and window settings. ProcDataEMon and ProcDataEMonFzg check a packet
' against the Paket row of its EID to reject repeats, then either store it in the first free slot
' or, for vehicle packets of number 42, merge it with the stored copy. ProcDataEMon also copies
' fields into the matching EListe entry and raises the list refresh flags. The Log* methods read
' log files line by line, decrypting them when the name contains LogExtension, and pass each line
' to ProcData or ProcDataEMonFzg; LogReadWrite also forwards lines to clients and the master
' connection. The Cl* methods look up, change and remove ClientClass entries in ClColl, matched by
' IPPort.
Imports System.IO
Imports System.Globalization

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Returns -1 for a repeated packet, 0 for a short or failing packet, the number itself for
    ''' numbers below 10, and otherwise the packet number. A packet needs at least six fields
    ''' (indices 0 to 5); field 0 is the EID and field 3 the number.
    ''' </summary>
    Private Function ProcDataEMon(T As String, Optional SOURCE As String = "") As Integer
        ProcDataEMon = 0
        Dim ProtoNr As Integer = 0
        Dim EID As String = ""
        Dim D() As String = Split(T, Delimiter)

        ' Split always returns at least one element, so the length check on D is what actually
        ' keeps D(5) in range below.
        If Not IsNothing(D(0)) AndAlso UBound(D) >= 5 Then
            Try
                EID = D(0)
                Dim PaketIndex As Integer = PaketNr(EID)
                Dim Eventnr As Integer = EListeNr(EID)
                Dim Nr As Integer = Val(D(3))
                ' Numbers 0 to 9 are returned at once, without a repeat check and without being
                ' stored in Paket.
                If Nr < 10 Then
                    ProcDataEMon = Nr
                    Exit Function
                End If
                ProtoNr = Nr

                ' Only numbers below 40 or from 101 to 199 take part in repeat checking and EListe
                ' updates. Number 51 has its own branch below; all other numbers are returned
                ' unchanged.
                If Nr < 40 Or ((Nr > 100) And (Nr < 200)) Then
                    ' Slots are scanned in order and the first empty one ends the scan. This works
                    ' because slots fill from the front, so any stored packets all come before the
                    ' first empty slot.
                    For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Not Paket(PaketIndex, i) Is Nothing AndAlso Paket(PaketIndex, i) <> "" Then
                            If Paket(PaketIndex, i) = T Then
                                ProcDataEMon = -1
                                Exit Function
                            End If
                            Dim D2() As String = Split(Paket(PaketIndex, i), Delimiter)
                            ' For numbers 11 to 15 and 27, a repeat means the same value in field
                            ' 5 as any stored packet, whatever that packet's number is. For all
                            ' other numbers, any stored packet with the same number counts as a
                            ' repeat. So only the first packet of, for example, number 16 is kept
                            ' for each EID.
                            If ((Nr >= 11 And Nr <= 15) Or Nr = 27) And UBound(D2) > 2 Then
                                If UBound(D2) > 4 AndAlso D2(5) = D(5) Then
                                    ProcDataEMon = -1
                                    Exit Function
                                End If
                            Else
                                If UBound(D2) > 2 AndAlso D2(3) = D(3) Then
                                    ProcDataEMon = -1
                                    Exit Function
                                End If
                            End If
                        Else
                            ' The packet is stored only when a free slot is reached. If the row is
                            ' full, nothing is stored, but the packet still counts as new and goes
                            ' on to the EListe update.
                            Paket(PaketIndex, i) = T
                            Exit For
                        End If
                    Next

                    ' Only numbers 10 to 20 and 111 write to EListe. Numbers 18 to 20 only refresh
                    ' EID, SOURCE and the timestamps.
                    If (Nr >= 10 And Nr <= 20) Or Nr = 111 Then
                        If EListe(Eventnr) Is Nothing Then EListe(Eventnr) = New EDokuListeClass
                        EListe(Eventnr).EID = EID
                        If Nr = 10 Then EListe(Eventnr).EinsatzNr = D(5)
                        If Nr = 11 Then EListe(Eventnr).Ort = D(5)
                        If Nr = 12 Then EListe(Eventnr).Strasse = D(5)
                        If Nr = 13 Then EListe(Eventnr).Hausnummer = D(5)
                        If Nr = 14 Then EListe(Eventnr).Text = D(5)
                        If Nr = 15 Then EListe(Eventnr).StichwortText = D(5)                        '=Einsatzart
                        ' Begin and end times are parsed as German-culture dates (day.month
                        ' order). A parse failure lands in the Catch and returns 0, but the packet
                        ' already placed in Paket stays there, so a later copy of it counts as a
                        ' repeat.
                        If Nr = 16 Then EListe(Eventnr).ZeitBeginn = DateTime.Parse(D(5), New CultureInfo("de-DE"))
                        If Nr = 17 Then EListe(Eventnr).ZeitEnde = DateTime.Parse(D(5), New CultureInfo("de-DE"))
                        ' Field 5 of number 111 holds groups split by Delimiter2. With two parts,
                        ' GruppePri and GruppenRW are set and GruppenRO keeps its old value. A
                        ' third part also sets GruppenRO. Without Delimiter2, no groups change.
                        If Nr = 111 And D(5).Contains(Delimiter2) Then
                            Dim G() As String = Split(D(5), Delimiter2)
                            EListe(Eventnr).GruppePri = G(0)
                            EListe(Eventnr).GruppenRW = G(1)
                            If UBound(G) > 1 Then EListe(Eventnr).GruppenRO = G(2)
                        End If
                        If SOURCE <> "" Then EListe(Eventnr).SOURCE = SOURCE
                        If SOURCE = "DIVERA" Then EListe(Eventnr).DiveraAlarmSent = 1

                        ' These flags, together with ZeitUpdate and MasterSlaveSync, mark the
                        ' entry as changed for the code that refreshes the list view and syncs
                        ' with the master.
                        EinsatzListeAktualisiert = 1
                        UpdateListViewNeeded = 1
                        EListe(Eventnr).ZeitUpdate = Now
                        EListe(Eventnr).MasterSlaveSync = 1
                    End If

                ElseIf Nr = 51 Then 'Chat
                    ' Unlike the first loop, only a Nothing slot is treated as free here; a slot
                    ' holding an empty string is skipped.
                    For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                        If Paket(PaketIndex, i) = T Then
                            'bereits vorhanden
                            ProcDataEMon = -1
                            Exit Function
                        ElseIf Paket(PaketIndex, i) Is Nothing Then
                            Paket(PaketIndex, i) = T
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                ProcDataEMon = 0
                Exit Function
            End Try

            ProcDataEMon = ProtoNr
        End If
    End Function

    ''' <summary>
    ''' Handles only vehicle packets of number 42. It returns "" for a short packet, another number,
    ''' an exact repeat, a full row or an exception. For a new vehicle it returns the packet
    ''' unchanged after storing it. For a vehicle already stored it returns a merged packet.
    ''' </summary>
    Private Function ProcDataEMonFzg(T As String) As String
        Dim D() As String = Split(T, Delimiter)
        If D(0) Is Nothing Then
            ProcDataEMonFzg = ""
            Exit Function
        End If

        If UBound(D) < 5 Then
            ProcDataEMonFzg = ""
            Exit Function
        End If

        Try
            Dim PaketNrA As Integer = PaketNr(D(0))
            Dim Nr As Integer = Val(D(3))
            If Nr <> 42 Then
                ProcDataEMonFzg = ""
                Exit Function
            End If

            If Nr = 42 Then
                For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                    If Not Paket(PaketNrA, i) Is Nothing AndAlso Paket(PaketNrA, i) <> "" Then
                        If Paket(PaketNrA, i) = T Then
                            ProcDataEMonFzg = ""
                            Exit Function
                        End If
                        Dim D2() As String = Split(Paket(PaketNrA, i), Delimiter)
                        ' A stored packet with the same number is matched to the new one by the
                        ' first Delimiter2 sub-field of field 5. The new packet needs more than 11
                        ' sub-fields and the stored one more than 9.
                        If UBound(D2) > 4 AndAlso D2(3) = D(3) Then
                            Dim DI() As String = Split(D(5), Delimiter2)
                            Dim DI2() As String = Split(D2(5), Delimiter2)
                            If DI(0) = DI2(0) And UBound(DI) > 10 And UBound(DI2) > 8 Then
                                ' Merging starts from the stored packet's values, so data already
                                ' in Paket takes precedence. The stored line itself is not
                                ' replaced; only the returned string carries the merge.
                                Dim F2 As EDokuFahrzeugClass = New EDokuFahrzeugClass
                                F2.Name = DI2(0)
                                F2.Staerke = DI2(1)
                                F2.Abschnitt = DI2(2)
                                F2.FMS = DI2(3)
                                F2.Info = DI2(4)
                                F2.Km = DI2(5)
                                ' Sub-fields 8 and 9 map to S1 and S2, while 6 and 7 map to S3 and
                                ' S4. Later sub-fields are optional and read only when the stored
                                ' packet is long enough.
                                F2.DateTimeS1 = XDate(DI2(8))
                                F2.DateTimeS2 = XDate(DI2(9))
                                F2.DateTimeS3 = XDate(DI2(6))
                                F2.DateTimeS4 = XDate(DI2(7))
                                If UBound(DI2) >= 10 Then F2.DateTimeS7 = XDate(DI2(10))
                                If UBound(DI2) >= 11 Then F2.DateTimeS8 = XDate(DI2(11))
                                If UBound(DI2) >= 13 Then
                                    F2.DateTimeZugeteilt = XDate(DI2(12))
                                    F2.DateTimeUebermittelt = XDate(DI2(13))
                                    If UBound(DI2) >= 14 Then F2.AGT = DI2(14)
                                    If UBound(DI2) >= 15 Then F2.DateTimeS6 = XDate(DI2(15))
                                End If

                                If DI(6) <> "" And DI2(6) = "" Then F2.DateTimeS3 = XDate(DI(6))
                                If DI(7) <> "" And DI2(7) = "" Then F2.DateTimeS4 = XDate(DI(7))
                                ' A new S1 (and S2 on the next line) is taken only when the stored
                                ' value is empty, the new time is later than both S3 and S4, and
                                ' at least one of S3 or S4 has a year after 2010. For example, if
                                ' S3 is empty and S4 is set, a new S1 earlier than S4 is ignored.
                                If DI(8) <> "" And DI2(8) = "" And ((XDate(DI(8)) > F2.DateTimeS3) And (XDate(DI(8)) > F2.DateTimeS4)) And ((F2.DateTimeS3.Year > 2010) Or (F2.DateTimeS4.Year > 2010)) Then F2.DateTimeS1 = XDate(DI(8))
                                If DI(9) <> "" And DI2(9) = "" And ((XDate(DI(9)) > F2.DateTimeS3) And (XDate(DI(9)) > F2.DateTimeS4)) And ((F2.DateTimeS3.Year > 2010) Or (F2.DateTimeS4.Year > 2010)) Then F2.DateTimeS2 = XDate(DI(9))

                                ' Text sub-fields 1 to 5 are filled from the new packet only where
                                ' the stored value is empty.
                                If F2.Staerke = "" Then F2.Staerke = DI(1)
                                If F2.Abschnitt = "" Then F2.Abschnitt = DI(2)
                                If F2.FMS = "" Then F2.FMS = DI(3)
                                If F2.Info = "" Then F2.Info = DI(4)
                                If F2.Km = "" Then F2.Km = DI(5)

                                ' The reply keeps fields 0 to 2 of the incoming packet, fixes the
                                ' number to 42, and puts "&" in field 4, followed by the merged
                                ' vehicle as text.
                                ProcDataEMonFzg = D(0) & Delimiter & D(1) & Delimiter & D(2) & Delimiter & "42" & Delimiter & "&" & Delimiter & F2.ToString

                                Exit Function
                            End If
                        End If
                    Else
                        ' The first free slot is reached only when no stored packet matched the
                        ' vehicle name, so the vehicle is new for this EID and the packet is
                        ' passed on as it is.
                        Paket(PaketNrA, i) = T
                        ProcDataEMonFzg = T
                        Exit Function
                    End If
                Next
            End If
        Catch ex As Exception
            ProcDataEMonFzg = ""
            Exit Function
        End Try

        ProcDataEMonFzg = ""
    End Function


    '###########################################################################################
    '###########################################################################################
    '###########################################################################################
    '###########################################################################################
    Public Sub LogRead(Filename As String, Optional DoUpdate As Boolean = True)
        Dim S1 As StreamReader
        Dim Tx As String = ""
        Dim EnDec As Boolean = False
        ' The extension test uses the lowercased name, so the match ignores case only when
        ' LogExtension is itself lowercase.
        If Filename.ToLower.Contains(LogExtension) Then EnDec = True

        Try
            S1 = New System.IO.StreamReader(Filename, System.Text.Encoding.Default)
            Do While Not S1.EndOfStream
                Tx = S1.ReadLine
                If EnDec = True Then Tx = Decrypt(Tx, LogKey)
                If Tx.Length > 8 And Tx.Contains(Delimiter.ToString) Then
                    Call ProcData(Tx, True, "", "", "", False, "")
                End If
            Loop
            S1.Close()

            If DoUpdate Then UpdateListView()
        Catch ex As Exception
            ' Any error, including a failed decrypt of one line, stops reading the rest of the
            ' file; lines before it stay processed.
            ErrLogWrite("LogRead: " & ex.ToString)
            If S1 IsNot Nothing Then S1.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Replays a log file and forwards each line: it writes the line to the log, sends it to
    ''' clients and to the master. The eDokuAutoFile group values are passed both to ProcData and to
    ''' the group-based send.
    ''' </summary>
    Public Sub LogReadWrite(Filename As String)
        Dim S1 As StreamReader
        Dim Text As String = ""
        Dim EnDec As Boolean = False
        If Filename.ToLower.Contains(LogExtension) Then EnDec = True

        Try
            S1 = New System.IO.StreamReader(Filename, System.Text.Encoding.Default)
            Do While Not S1.EndOfStream
                Text = S1.ReadLine
                If EnDec = True Then Text = Decrypt(Text, LogKey)
                If Text.Length > 8 And Text.Contains(Delimiter.ToString) Then
                    Dim Nr As Integer
                    ' Only files whose name contains "AutoEinsatz" route number-42 lines through
                    ' the vehicle merge. There "" means a repeat or rejection, so the line is
                    ' neither logged nor sent.
                    If Filename.Contains("AutoEinsatz") AndAlso Text.Contains(Delimiter & "42" & Delimiter) Then
                        Text = ProcDataEMonFzg(Text)
                        Nr = 42
                    Else
                        ' On this path Text is not changed, so every line that passes the length
                        ' check is logged and forwarded, whatever number ProcData returns.
                        Nr = ProcData(Text, True, eDokuAutoFileGrPri, eDokuAutoFileGrRW, eDokuAutoFileGrRO, False, "")
                    End If

                    If (Text <> "") Then
                        LogWrite(Text, "")
                        ' Lines of number 51 or 42 go out through both SendToAllClients calls:
                        ' first this one, then the group-based one further down.
                        If Nr = 51 Or Nr = 42 Then
                            If Text.EndsWith(vbCrLf) = False Then Text = Text & vbCrLf
                            s.SendToAllClients(Text, True, edServerKey)
                        End If
                        If Not IsNothing(MasterCl) AndAlso MasterCl.IsConnected Then
                            MasterCl.SendData(Encrypt(Text, MasterServerKey))
                        End If
                        s.SendToAllClients(Text & vbCrLf, eDokuAutoFileGrPri, eDokuAutoFileGrRW, eDokuAutoFileGrRO, edServerKey, 0, 3)
                    End If
                End If
            Loop
            S1.Close()

            UpdateListView()
        Catch ex As Exception
            ErrLogWrite("LogReadWrite: " & ex.ToString)
            If S1 IsNot Nothing Then S1.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Writes a decrypted copy of the log, line by line, to a file with LogExtension replaced by
    ''' ".eva". Any existing copy is overwritten. SaveFile is never changed, so every line is
    ''' decrypted.
    ''' </summary>
    Public Sub LogReadWriteDecrypt(Filename As String)
        Dim S1 As StreamReader
        Dim S2 As StreamWriter
        Dim Text As String = ""
        Dim SaveFile As Boolean = True
        Dim SaveFilename As String = Filename.Replace(LogExtension, ".eva")

        Try
            S1 = New System.IO.StreamReader(Filename, System.Text.Encoding.Default)
            S2 = New System.IO.StreamWriter(SaveFilename, False, System.Text.Encoding.Default)
            Do While Not S1.EndOfStream
                Text = S1.ReadLine
                If SaveFile = True Then Text = Decrypt(Text, LogKey)
                S2.WriteLine(Text)
            Loop
            S1.Close()
            S2.Close()
        Catch ex As Exception
            ErrLogWrite("LogReadWriteDecr: " & ex.ToString)
            If S1 IsNot Nothing Then S1.Close()
            If S2 IsNot Nothing Then S2.Close()
        End Try
    End Sub

    '###########################################################################################
    Public Function GetClientUsername(CLID As String) As String
        If CLID = "" Then
            GetClientUsername = ""
        Else
            For Each C As ClientClass In ClColl
                If C.IPPort = CLID Then
                    GetClientUsername = C.Username
                    Exit Function
                End If
            Next
            GetClientUsername = ""
        End If
    End Function

    ''' <summary>
    ''' Every entry matching both IPPort and CLID is updated. The result is True if any of them had
    ''' a different chat name. Errors are swallowed and the value reached so far is returned.
    ''' </summary>
    Public Function ClListeUpdateChatName(IPPort As String, CLID As String, ChatName As String) As Boolean
        'False: ChatName ist unverändert
        'True:  ChatName hat sich geändert
        ClListeUpdateChatName = False

        Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort AndAlso ClColl(i).CLID = CLID Then
                    If ClColl(i).ChatName <> ChatName Then ClListeUpdateChatName = True
                    ClColl(i).ChatName = ChatName
                    ClColl(i).TimeUpdate = Now
                End If
            Next
        Catch ex As Exception

        End Try
    End Function

    Public Sub ClListeUpdateMaxAlter(IPPort As String, MaxAlter As Integer)
        Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ' Values of 0 or 1, and negative ones, are replaced by MaxAlterPaket; a value
                    ' of 5 is kept as 5.
                    If MaxAlter < 2 Then       'MaxAlter = Anzahl sekunden wielange eine Opt (Title, Text ...) als Datum in den Paketen gepseichert wird
                        MaxAlter = MaxAlterPaket
                    End If
                    ClColl(i).MaxAlterED = MaxAlter
                    ClColl(i).TimeUpdate = Now
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Adds a client or updates it by IPPort. An EID of "-" is the disconnect signal: it removes
    ''' the entry and tells the other clients of the same EID.
    ''' </summary>
    Public Sub ClListeUpdate(IPPort As String, CLID As String, EID As String, Optional Username As String = "")        'Neuen client hinzufügen / aktualisieren
        Try
            Dim CIndex As Integer = -1
            Dim ClFound As Boolean = False
            Dim DisconnectDatenStr As String = ""
            Dim PrevEID As String = "xxx"
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    CIndex = i
                    ClFound = True
                    If EID = "-" Then
                        ' The disconnect notice is number 90 and is built from the entry's values
                        ' before they are changed. It uses the old EID, the CLID and the chat
                        ' name, with a trailing Delimiter2.
                        DisconnectDatenStr = ClColl(i).EID & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & ClColl(i).CLID & Delimiter & "90" & Delimiter & "-" & Delimiter & ClColl(i).ChatName & Delimiter2
                        PrevEID = ClColl(i).EID
                    End If
                    ' Every entry with this IPPort is updated. CIndex keeps the last one, and only
                    ' that one is removed on disconnect.
                    ClColl(i).EID = EID
                    If CLID <> "" Then ClColl(i).CLID = CLID
                    If Username <> "" Then ClColl(i).Username = Username
                    ClColl(i).TimeUpdate = Now
                End If
            Next
            If EID = "-" Then
                If CIndex > -1 Then
                    ClColl.RemoveAt(CIndex)
                    If DisconnectDatenStr <> "" And ClColl.Count > 0 Then       'Disconnect
                        For i As Integer = 0 To ClColl.Count - 1
                            ' Only clients that were on the same EID as the leaving client get the
                            ' encrypted notice. With "xxx" as the starting value, nothing matches
                            ' unless an entry was found.
                            If ClColl(i).EID = PrevEID Then
                                s.SendToClient_byIPPort(ClColl(i).IPPort, Encrypt(DisconnectDatenStr, edServerKey) & vbCrLf, True)
                            End If
                        Next
                    End If
                End If
            End If

            If ClFound = False Then
                Dim CL As New ClientClass
                CL.IPPort = IPPort
                CL.EID = EID
                CL.CLID = CLID
                ' New clients start at AuthLevel 0, which ClIsAuthorized also returns for unknown
                ' clients.
                CL.AuthLevel = 0
                CL.Username = Username
                ClColl.Add(CL)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sets the level of the first entry with this IPPort only; other fields stay as they are.
    ''' </summary>
    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer)
        Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer, Username As String)
        Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    ClColl(i).Username = Username
                    ' Group rights are copied from the user record. If GetUser finds nothing, the
                    ' entry keeps its previous groups, but level and username are already changed.
                    Dim U As EDokuUserClass = GetUser(Username, False)
                    If IsNothing(U) Then
                        Exit For
                    End If
                    ClColl(i).GruppePri = U.GruppePri
                    ClColl(i).GruppenRW = U.GruppenRW
                    ClColl(i).GruppenRO = U.GruppenRO
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Like the overload above, but also records the clock difference to the client. The timestamp
    ''' is parsed as a German-culture date.
    ''' </summary>
    Public Sub ClSetAuthorized(IPPort As String, AuthLevel As Integer, Username As String, TimeStamp As String)
        Try
            Dim TN As Date = Now
            Try
                TN = Date.Parse(TimeStamp, New CultureInfo("de-DE"))
            Catch ex As Exception
                ' An unreadable timestamp falls back to Now, giving an offset of about zero.
                TN = Now
            End Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClColl(i).AuthLevel = AuthLevel
                    ClColl(i).Username = Username
                    ' The offset is local time minus client time, in seconds. A client whose clock
                    ' runs 30 seconds behind gives about +30.
                    ClColl(i).TimeOffset = Now.Subtract(TN).TotalSeconds
                    Dim U As EDokuUserClass = GetUser(Username, False)
                    If IsNothing(U) Then
                        Exit For
                    End If
                    ClColl(i).GruppePri = U.GruppePri
                    ClColl(i).GruppenRW = U.GruppenRW
                    ClColl(i).GruppenRO = U.GruppenRO
                    Exit For
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Returns the level of the first entry with this IPPort, or 0 if there is none or an error
    ''' occurs.
    ''' </summary>
    Public Function ClIsAuthorized(IPPort As String) As Integer
        Try
            For i As Integer = 0 To ClColl.Count - 1
                If ClColl(i).IPPort = IPPort Then
                    ClIsAuthorized = ClColl(i).AuthLevel
                    Exit Function
                End If
            Next
        Catch ex As Exception

        End Try
        ClIsAuthorized = 0
    End Function

    ''' <summary>
    ''' Returns the position of the first entry with this IPPort, or -1. There is no Try, so errors
    ''' reach the caller.
    ''' </summary>
    Public Function ClListeIndex(IPPort As String) As Integer
        For i As Integer = 0 To ClColl.Count - 1
            If ClColl(i).IPPort = IPPort Then
                ClListeIndex = i
                Exit Function
            End If
        Next

        ClListeIndex = -1
    End Function

    Private Sub SettingsSave()
        My.Settings.Form1Window = Me.WindowState
        ' Size is stored only in the normal state, so a maximized or minimized size never replaces
        ' the last normal size.
        If Me.WindowState = FormWindowState.Normal Then
            My.Settings.Form1Height = Me.Height
            My.Settings.Form1Width = Me.Width
        End If
        My.Settings.Form1LastPosition = Me.Location  'aktuelle Window-Position speichern zur Anwendung in ShowMessage
        My.Settings.Save()
    End Sub
    Public Sub SettingsLoad()
        Me.WindowState = My.Settings.Form1Window
        ' Stored sizes below MinimumSize are raised to it and written back to the settings before
        ' being applied.
        If My.Settings.Form1Height < Me.MinimumSize.Height Then My.Settings.Form1Height = Me.MinimumSize.Height
        Me.Height = My.Settings.Form1Height

        If My.Settings.Form1Width < Me.MinimumSize.Width Then My.Settings.Form1Width = Me.MinimumSize.Width
        Me.Width = My.Settings.Form1Width

        ' When no position has been saved yet, the form keeps its current location, and that
        ' location is stored as the starting value.
        If My.Settings.Form1LastPosition.X = -1 Then     '-1 = Init-Wert
            My.Settings.Form1LastPosition = Me.Location  'aktuelle Window-Position speichern zur Anwendung in ShowMessage
        Else
            Me.Location = My.Settings.Form1LastPosition   'letzte Window-Position wieder anwenden
        End If
    End Sub

End Class
