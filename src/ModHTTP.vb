' Serves a small HTTP and WebSocket server. It parses raw request text into a header dictionary
' and a request target, maps that target to a relative file name, reads files, builds MD5 hex
' digests and looks up web users in the global UserList. The JSON builders read the global
' incident list EListe and the per-incident text rows in the global Paket array: PaketNr picks the
' row, Delimiter and Delimiter2 split the fields, and ToJSON output is joined into arrays.
' EListeToJSON and GetNewestEID apply the same age window and the same Berechtigung rule, so a
' change to one filter usually belongs in both. The WebSocket helpers wrap a string or byte
' payload into a single frame with FIN set, an optional mask key and the matching length encoding.
Imports System.IO
Imports System.Text


Module ModHTTP


    ''' <summary>
    ''' Walks the request text line by line. It keeps the target of a GET or POST request line and
    ''' copies every "Key: value" line into HeaderDict until the first empty line, then returns the
    ''' target. Unlike ProcHeaders it does not trim keys or values, does not recognise DELETE or
    ''' OPTIONS, and does not hand back the body.
    ''' </summary>
    Public Function SetHeaders(ByRef HeaderDict As Dictionary(Of String, String), HeaderString As String) As String

        Dim RequestTarget As String

        Dim Header() As String
        Dim HeaderLine As Integer
        Dim keydelimterpos As Integer
        Dim key As String
        Dim value As String


        SetHeaders = ""
        RequestTarget = ""

        ' Without any CRLF the text is not split at all, so a single unterminated line returns ""
        ' and leaves HeaderDict unchanged.
        If (HeaderString.Contains(vbCrLf)) Then
            Header = Split(HeaderString, vbCrLf)
            ' Every line is tested against both request-line prefixes and the ": " split; only the
            ' empty line stops the loop early.
            For HeaderLine = 0 To UBound(Header)

                If (Header(HeaderLine).StartsWith("GET ")) Then
                    ' The second space-separated token is the target: "GET /app.js HTTP/1.1" gives
                    ' "/app.js". A later matching line would overwrite it.
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If

                If (Header(HeaderLine).StartsWith("POST ")) Then
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If


                ' InStr is 1-based. For "Host: x" it returns 5, so the key is the first 4
                ' characters and the value starts at 0-based index 6, after the colon and the
                ' space. Requiring more than 1 skips lines that start with ": ".
                keydelimterpos = InStr(Header(HeaderLine), ": ")

                If (keydelimterpos > 1) Then

                    key = Header(HeaderLine).Substring(0, keydelimterpos - 1)
                    value = Header(HeaderLine).Substring(keydelimterpos + 1)

                    ' A repeated header replaces the earlier value, so the last occurrence wins.
                    ' Key matching follows the comparer of the dictionary the caller passed in.
                    If (HeaderDict.ContainsKey(key)) Then
                        HeaderDict.Item(key) = value
                    Else
                        HeaderDict.Add(key, value)
                    End If

                End If

                ' Header Complete
                If (Header(HeaderLine) = "") Then
                    ' The empty line between header and body ends parsing, so body lines that
                    ' contain ": " never reach HeaderDict.
                    SetHeaders = RequestTarget
                    Exit Function
                End If

            Next
        End If

        ' Reached when no empty line was found, for example when the text ends right after the
        ' last header's CRLF.
        SetHeaders = RequestTarget

    End Function


    ''' <summary>
    ''' Request Header aus String lesen. <br/>
    ''' ReqDatal liefert den Inhalt nach der Leerzeile zurück.
    ''' </summary>
    ''' <param name="HeaderDict">HeaderInhalte aus dem Header als Dictionary</param>
    ''' <param name="ReqData">ReqDatal liefert den Inhalt nach der Leerzeile zurück</param>
    ''' <param name="HeaderString">Empfangener Request-Header</param>
    ''' <returns>Das angfragte Dokument</returns>
    Public Function ProcHeaders(ByRef HeaderDict As Dictionary(Of String, String),
        ByRef ReqData As String, HeaderString As String) As String

        Dim Header() As String
        Dim HeaderLine As Integer
        Dim keydelimterpos As Integer

        Dim key As String
        Dim value As String
        Dim RequestTarget As String

        Dim LineBreakPos As Integer

        ProcHeaders = ""
        RequestTarget = ""

        ' Does the same header walk as SetHeaders. It also trims keys and values, accepts DELETE
        ' and OPTIONS request lines, and hands everything after the first blank line back through
        ' ReqData.
        If (HeaderString.Contains(vbCrLf)) Then

            ' Example: "GET / HTTP/1.1" is 14 characters, so for that line, then CRLF CRLF, then
            ' "abc", InStr finds the blank line at 15. Substring(18) skips the four break
            ' characters and gives "abc". With no body the length is 18, the test 15 < 15 fails,
            ' and ReqData keeps whatever the caller passed in.
            LineBreakPos = InStr(HeaderString, vbCrLf & vbCrLf)
            If LineBreakPos > 0 AndAlso LineBreakPos < HeaderString.Length - 3 Then
                ReqData = HeaderString.Substring(LineBreakPos + 3)
            End If

            Header = Split(HeaderString, vbCrLf)
            For HeaderLine = 0 To UBound(Header)

                ' Only the four listed methods set the target; for any other method the returned
                ' target stays "".
                If (Header(HeaderLine).StartsWith("GET ")) Then
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If

                If (Header(HeaderLine).StartsWith("POST ")) Then
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If

                If (Header(HeaderLine).StartsWith("DELETE ")) Then
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If

                If (Header(HeaderLine).StartsWith("OPTIONS ")) Then
                    RequestTarget = Split(Header(HeaderLine), " ")(1)
                End If

                keydelimterpos = InStr(Header(HeaderLine), ": ")

                If (keydelimterpos > 1) Then

                    ' Trimming means "Key : value" still yields "Key" and "value", whereas
                    ' SetHeaders would keep the space in the key.
                    key = Header(HeaderLine).Substring(0, keydelimterpos - 1).Trim
                    value = Header(HeaderLine).Substring(keydelimterpos + 1).Trim

                    If (HeaderDict.ContainsKey(key)) Then
                        HeaderDict.Item(key) = value
                    Else
                        HeaderDict.Add(key, value)
                    End If

                End If

                ' Header Complete
                If (Header(HeaderLine) = "") Then
                    ' Only headers before the first empty line are collected; the body is
                    ' available solely through ReqData.
                    ProcHeaders = RequestTarget
                    Exit Function
                End If

            Next
        End If

        ProcHeaders = RequestTarget

    End Function

    ''' <summary>
    ''' Von Request-URL zu Dateiname
    ''' </summary>
    ''' <param name="RawURL"></param>
    ''' <returns></returns>
    Public Function HTTPFileName(RawURL As String) As String

        ' Get Ressource
        HTTPFileName = RawURL.Replace("../", "")
        ' The "../" text is removed first. The segment filter below also drops ".." written with
        ' backslashes: "/a/..\b" survives this Replace but ends as "a/b".
        If (HTTPFileName.StartsWith("/")) Then
            HTTPFileName = HTTPFileName.Substring(1)
        End If

        ' Alles ab # entfernen

        Dim InStr1 = InStr(HTTPFileName, "#")
        ' The fragment is cut before the query, so both "x.html?v=1#top" and "x.html#top?v=1" end
        ' as "x.html".
        If (InStr1 >= 1) Then
            HTTPFileName = HTTPFileName.Substring(0, InStr1 - 1)
        End If

        ' Alles ab ? entfernen
        InStr1 = InStr(HTTPFileName, "?")
        If (InStr1 >= 1) Then
            HTTPFileName = HTTPFileName.Substring(0, InStr1 - 1)
        End If

        ' Trim removes surrounding whitespace before the segment split, so a target of only spaces
        ' falls through to index.html.
        HTTPFileName = HTTPFileName.Trim

        ' Nur Pfadteile unterhalb des Web-Verzeichnisses zulassen
        Dim Segmente As New List(Of String)
        ' Backslashes count as separators. Segments containing a colon, such as "C:", are dropped,
        ' as are non-empty segments made only of spaces and dots, like "." or "..". Empty segments
        ' stay, so a trailing slash survives the Join.
        For Each Segment As String In HTTPFileName.Replace("\", "/").Split("/"c)
            If Segment.Contains(":") Then Continue For
            If Segment <> "" AndAlso Segment.Trim(" "c, "."c) = "" Then Continue For
            Segmente.Add(Segment)
        Next
        ' TrimStart removes the slashes that empty leading segments produce: "//x" becomes "/x"
        ' above, splits into "" and "x", joins to "/x" and ends as "x".
        HTTPFileName = String.Join("/", Segmente).TrimStart("/"c)

        ' Index.html wenn leer
        If (HTTPFileName = "") Then HTTPFileName = "index.html"
        ' A directory request such as "docs/" becomes "docs/index.html". The result never starts
        ' with a slash.
        If HTTPFileName.EndsWith("/") Then HTTPFileName = HTTPFileName & "index.html"

    End Function


    ''' <summary>
    ''' Lesen einer Datein mit automatischer Codepage-Erkennung
    ''' </summary>
    ''' <param name="Filename">Name der zu lesenden Date</param>
    ''' <returns>Dateiinhalt als String</returns>
    Public Function ReadFile(Filename As String) As String

        ' Returns "" whenever opening or reading throws, so callers cannot tell a missing file
        ' from an empty one.
        ReadFile = ""

        ' Wenn Datei gefunden, einlesen
        Try

            Dim fs As StreamReader

            ' This StreamReader constructor checks for a byte order mark and falls back to the
            ' system default code page only when none is present.
            fs = New StreamReader(Filename, Encoding.Default)
            ReadFile = fs.ReadToEnd
            fs.Close()

        Catch ex As Exception

        End Try

    End Function


    ''' <summary>
    ''' Hashes the file contents as a stream and returns 32 lowercase hex characters, or "" when the
    ''' path does not exist.
    ''' </summary>
    Public Function getFileMd5(theFile As String) As String

        If My.Computer.FileSystem.FileExists(theFile) Then

            Dim CryptObj As System.Security.Cryptography.MD5CryptoServiceProvider
            Dim FileStram As System.IO.FileStream
            Dim ByteArray As Byte()

            CryptObj = New System.Security.Cryptography.MD5CryptoServiceProvider()
            FileStram = New System.IO.FileStream(theFile, System.IO.FileMode.Open, System.IO.FileAccess.Read)

            ByteArray = CryptObj.ComputeHash(FileStram)

            FileStram.Close()
            FileStram.Dispose()

            Return ByteArrayToString(ByteArray)

        Else

            Return ""

        End If

    End Function


    ''' <summary>
    ''' The text is encoded as ASCII, where each non-ASCII character becomes "?". The result is 32
    ''' lowercase hex characters, as from getFileMd5.
    ''' </summary>
    Public Function getMd5(ByVal S As String) As String

        Dim MD5CryptObj As System.Security.Cryptography.MD5CryptoServiceProvider
        Dim ByteArray As Byte()

        'Erzeugen des Crypto-Objektes:
        MD5CryptObj = New System.Security.Cryptography.MD5CryptoServiceProvider()

        'Der übergebene String wird nun MD5-verschlüsselt
        'und in ein Byte-Array umgewandelt:
        ByteArray = MD5CryptObj.ComputeHash(System.Text.Encoding.ASCII.GetBytes(S))

        Return ByteArrayToString(ByteArray)

    End Function

    ''' <summary>
    ''' Each byte becomes two uppercase hex digits, then the whole string is lowered: {171, 5} gives
    ''' "AB05" and then "ab05".
    ''' </summary>
    Public Function ByteArrayToString(arrInput As Byte()) As String
        Dim i As Integer
        Dim s As New StringBuilder(arrInput.Length * 2)
        For i = 0 To arrInput.Length - 1
            s.Append(arrInput(i).ToString("X2"))
        Next
        Return s.ToString.ToLower
    End Function


    ''' <summary>
    ''' Reverses ByteArrayToString for even-length input. Each pair of hex digits, upper or lower
    ''' case, becomes one byte, so "0041" gives {0, 65}. A pair that is not hex makes Convert.ToByte
    ''' throw.
    ''' </summary>
    Public Function HexToByteArray(hex As String) As Byte()

        Dim l As Integer
        Dim i As Integer
        Dim ByteArray() As Byte

        l = hex.Length / 2
        ReDim ByteArray(l - 1)

        For i = 0 To l - 1
            ByteArray(i) = Convert.ToByte(hex.Substring(i * 2, 2), 16)
        Next

        Return ByteArray

    End Function

    ''' <summary>
    ''' Decodes a hex string as big-endian UTF-16: "0041" becomes the bytes {0, 65} and then "A".
    ''' </summary>
    Public Function UCS2String(UText As String) As String
        Dim ucsbytes() As Byte
        ucsbytes = HexToByteArray(UText)
        Return System.Text.Encoding.BigEndianUnicode.GetString(ucsbytes)
    End Function


    ''' <summary>
    ''' Liefert einen EDokuUserClass Object für den übergebenen WebPassKey wenn gefunden, ansonsten Nothing
    ''' </summary>
    ''' <param name="Userkey"></param>
    ''' <returns></returns>
    Public Function GetUserHTTPkey(Userkey As String) As EDokuUserClass
        ' Only users with Typ 4 are considered. The first one whose UserKey matches exactly,
        ' including case, is returned.
        For Each lUser As EDokuUserClass In UserList

            If lUser.Typ = 4 Then

                If lUser.UserKey = Userkey Then
                    Return lUser
                End If

            End If

        Next

        Return Nothing

    End Function

    ''' <summary>
    ''' Liefert einen EDokuUserClass Object für den übergebenen Webnamen/Passwort wenn gefunden, ansonsten Nothing
    ''' </summary>
    ''' <param name="Username"></param>
    ''' <param name="Passwort"></param>
    ''' <returns></returns>
    Public Function GetUserHTTP(Username As String, Passwort As String) As EDokuUserClass
        For Each lUser As EDokuUserClass In UserList

            ' Username comparison ignores case by lowering both sides, and the password must match
            ' exactly. Only Typ 4 users qualify, and the first match in UserList wins.
            If lUser.Typ = 4 AndAlso lUser.Username.ToLower = Username.ToLower And lUser.Password = Passwort Then
                Return lUser
            End If

        Next

        Return Nothing

    End Function


#Region "Daten/HTTP"


    ''' <summary>
    ''' Liefer 401 Unauthorized Seite als String
    ''' </summary>
    ''' <returns></returns>
    Public Function HTTPUnAuthorized() As String

        ' Builds a complete response, from status line to body, that can be written to the socket
        ' as is.
        HTTPUnAuthorized = "HTTP/1.1 401 Unauthorized" & vbCrLf
        HTTPUnAuthorized = HTTPUnAuthorized & "Content-Type: text/html" & vbCrLf
        ' The "r" format gives the usual HTTP date form, applied after conversion to UTC.
        HTTPUnAuthorized = HTTPUnAuthorized & "Date: " & Now.ToUniversalTime.ToString("r") & vbCrLf
        HTTPUnAuthorized = HTTPUnAuthorized & "Server: eLION " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & vbCrLf
        HTTPUnAuthorized = HTTPUnAuthorized & "Connection: close" & vbCrLf
        ' The Basic challenge makes a browser ask for credentials and repeat the request with an
        ' Authorization header.
        HTTPUnAuthorized = HTTPUnAuthorized & "WWW-Authenticate: Basic realm=""Einsatzmanagement""" & vbCrLf
        Dim content As String
        content = "<HTML><HEAD><TITLE>401 Unauthorized</TITLE></HEAD><BODY><H1>401 Unauthorized</H1>Zugriff verweigert.</BODY></HTML>"
        ' Content-Length counts characters. That equals the byte count only because this body is
        ' pure ASCII.
        HTTPUnAuthorized = HTTPUnAuthorized & "Content-Length: " & content.Length.ToString & vbCrLf

        ' The empty line separates the headers from the body.
        HTTPUnAuthorized = HTTPUnAuthorized & vbCrLf
        HTTPUnAuthorized = HTTPUnAuthorized & content

    End Function

    ''' <summary>
    ''' Einsatzliste als JSON-String zurückgeben.
    ''' </summary>
    ''' <param name="lUser">User in dessen Auftrag</param>
    ''' <returns>JSON-String der Einsatzliste</returns>
    Public Function EListeToJSON(lUser As EDokuUserClass) As String

        ' Builds the array by string concatenation. It walks EListe from the highest index down
        ' and adds one ToJSON object per visible incident, each followed by "," and CRLF.
        EListeToJSON = "["

        ' Normal, nur Einsatzen bis MaxAlterPaket Stunden anzeigen, Abgeschlossene Einstätze bis 4 * MaxAlterPaket anzeigen
        Dim AlteraufModul As Integer
        AlteraufModul = MaxAlterPaket
        Dim AlteraufModulPlus As Integer
        AlteraufModulPlus = MaxAlterPaket * 4

        ' An incident is shown when it began less than MaxAlterPaket hours ago. It is also shown
        ' when its ZeitEnde lies before its ZeitBeginn and it began less than four times that many
        ' hours ago. With MaxAlterPaket = 24, an incident begun 30 hours ago appears only in the
        ' second case.
        For i = UBound(EListe) To LBound(EListe) Step -1

            ' Eintrag vorhanden
            If EListe(i) IsNot Nothing Then

                ' Einsatz neuer als AlteraufModul Stunden
                If (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < AlteraufModul) Or
                    ((EListe(i).ZeitEnde < EListe(i).ZeitBeginn) And (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < AlteraufModulPlus)) Then

                    ' Zugriff für User
                    Dim Zugriff As Integer

                    ' Zugriff auf Einsatz ermitteln
                    Zugriff = lUser.Berechtigung(EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO)
                    ' An incident without a primary group is writable for every user, whatever
                    ' Berechtigung returned.
                    If EListe(i).GruppePri = "" Then Zugriff = 2

                    ' Nur was mit Leserecht
                    If Zugriff > 0 Then
                        ' A Zugriff above 0 admits the incident; exactly 2 marks it writable for
                        ' the client through CanWrite.
                        Dim EintragWS = EListeToWS(EListe(i))
                        If Zugriff = 2 Then
                            EintragWS.CanWrite = True
                        Else
                            EintragWS.CanWrite = False
                        End If
                        EListeToJSON = EListeToJSON & ToJSON(EintragWS) & "," & vbCrLf
                    End If

                End If

            End If
        Next

        ' Removes the final "," and CRLF, three characters, so the array stays valid JSON. With no
        ' visible incidents the result is "[]".
        If EListeToJSON.EndsWith("," & vbCrLf) Then EListeToJSON = EListeToJSON.Substring(0, EListeToJSON.Length - 3)

        EListeToJSON = EListeToJSON & "]"


    End Function


    ''' <summary>
    ''' Returns the EID of the latest-starting incident the user may write to, using the same age
    ''' window and access rule as EListeToJSON. Returns "" if none qualifies.
    ''' </summary>
    Public Function GetNewestEID(lUser As EDokuUserClass) As String

        ' EID neuesten Einsatz für Web-Meldeweg zurückgeben

        ' Normal, nur Einsatzen bis MaxAlterPaket Stunden anzeigen, Abgeschlossene Einstätze bis 4 * MaxAlterPaket anzeigen
        Dim AlteraufModul As Integer
        AlteraufModul = MaxAlterPaket
        Dim AlteraufModulPlus As Integer
        AlteraufModulPlus = MaxAlterPaket * 4

        ' Incidents that start on or before this floor are never chosen.
        Dim MaxDatum As Date = CDate("01.01.2000")
        Dim MaxEintrag As String = ""

        For i = UBound(EListe) To LBound(EListe) Step -1

            ' Eintrag vorhanden
            If EListe(i) IsNot Nothing Then

                ' Einsatz neuer als AlteraufModul Stunden
                If (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < AlteraufModul) Or
                    ((EListe(i).ZeitEnde < EListe(i).ZeitBeginn) And (Now.Subtract(EListe(i).ZeitBeginn).TotalHours < AlteraufModulPlus)) Then

                    ' Zugriff für User
                    Dim Zugriff As Integer

                    ' Zugriff auf Einsatz ermitteln
                    Zugriff = lUser.Berechtigung(EListe(i).GruppePri, "$" & EListe(i).GruppenRW, "$" & EListe(i).GruppenRO)
                    If EListe(i).GruppePri = "" Then Zugriff = 2

                    ' Nur was mit Schreibrecht
                    If Zugriff > 1 Then
                        ' The comparison is strict, so among equal start times the first one met,
                        ' the one with the highest index, is kept.
                        If EListe(i).ZeitBeginn > MaxDatum Then
                            MaxDatum = EListe(i).ZeitBeginn
                            MaxEintrag = EListe(i).EID
                        End If
                    End If

                End If

            End If
        Next

        Return MaxEintrag

    End Function

    Public Function EListeToWS(Eliste As EDokuListeClass) As EDokuListeWSClass
        ' Copies the display fields into the web-service shape. Both times are converted to UTC
        ' and written as yyyy-MM-ddTHH:mm:ss followed by a literal Z. CanWrite is left for the
        ' caller to set.
        EListeToWS = New EDokuListeWSClass With {.EID = Eliste.EID,
        .EinsatzNr = Eliste.EinsatzNr,
        .Hausnummer = Eliste.Hausnummer,
        .Ort = Eliste.Ort,
        .Stichwort = Eliste.StichwortText,
        .Strasse = Eliste.Strasse,
        .Text = Eliste.Text,
        .ZeitBeginn = Eliste.ZeitBeginn.ToUniversalTime.ToString("s") & "Z",
        .ZeitEnde = Eliste.ZeitEnde.ToUniversalTime.ToString("s") & "Z"}

    End Function

    ''' <summary>
    ''' Meldungs-Paket im String Format in Meldungs-Class umwandeln.
    ''' </summary>
    Public Function PaketZeileToMeldungWS(S As String) As MeldungWSclass

        ' Returns a new object even for malformed rows. Fields stay at their defaults unless the
        ' row has at least six Delimiter parts and the sixth contains Delimiter2.
        PaketZeileToMeldungWS = New MeldungWSclass

        If (S.Contains(Delimiter)) Then

            Dim PComp As String() = Split(S, Delimiter)
            ' PakNr--Typ--EigenerFunk-(0)--Abschnitt-$--abs--Sender--Empfänger--Meldung--AuftragsID

            ' Gelöschter Paket-Eintrag
            ' "--t$-"

            If UBound(PComp) > 4 Then

                If PComp(5).Contains(Delimiter2) Then

                    Dim PMessage As String() = Split(PComp(5), Delimiter2)

                    ' A fifth field of exactly "-" marks the entry as deleted; the message is
                    ' still parsed and returned.
                    If PComp(4) = "-" Then PaketZeileToMeldungWS.Geloescht = True

                    ' The time comes from the second field. CDate throws if it is not a date, and
                    ' the exception also propagates out of EinsatzMeldungenToJSON.
                    PaketZeileToMeldungWS.Zeit = CDate(PComp(1)).ToUniversalTime.ToString("s") & "Z"
                    ' Type and section can be read without a bounds check because a split on a
                    ' string containing Delimiter2 has at least two parts.
                    PaketZeileToMeldungWS.Typ = PMessage(0)
                    PaketZeileToMeldungWS.Abschnitt = PMessage(1)

                    ' Sender, receiver and text need at least five sub-fields, and the order ID
                    ' needs a sixth; shorter messages leave these at their defaults.
                    If UBound(PMessage) > 3 Then
                        PaketZeileToMeldungWS.Sender = PMessage(2)
                        PaketZeileToMeldungWS.Empfaenger = PMessage(3)
                        PaketZeileToMeldungWS.Text = PMessage(4)
                    End If

                    If UBound(PMessage) > 4 Then PaketZeileToMeldungWS.AuftragID = PMessage(5)

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Collects the message rows of one incident. Columns of that Paket row are scanned from the
    ''' highest index down, and only rows whose fourth field is "51" are converted.
    ''' </summary>
    Public Function EinsatzMeldungenToJSON(EID As String) As String

        EinsatzMeldungenToJSON = "["

        Dim Enr As Integer
        ' PaketNr maps the EID to the first index of the two-dimensional Paket array; the second
        ' index runs over that incident's rows.
        Enr = PaketNr(EID)

        For i = UBound(Paket, 2) To LBound(Paket, 2) Step -1

            ' Unset or empty cells are skipped, and a row needs at least six fields before its
            ' type field is compared.
            If (Paket(Enr, i) IsNot Nothing) AndAlso (Paket(Enr, i) <> "") Then

                Dim MDS As String()
                MDS = Split(Paket(Enr, i), Delimiter)

                If (UBound(MDS) > 4) Then

                    If MDS(3) = "51" Then
                        Dim Meldung As MeldungWSclass
                        Meldung = PaketZeileToMeldungWS(Paket(Enr, i))
                        EinsatzMeldungenToJSON = EinsatzMeldungenToJSON & ToJSON(Meldung) & "," & vbCrLf
                    End If

                End If

            End If

        Next

        ' Drops the trailing separator as in EListeToJSON, so an incident without messages yields
        ' "[]".
        If EinsatzMeldungenToJSON.EndsWith("," & vbCrLf) Then EinsatzMeldungenToJSON = EinsatzMeldungenToJSON.Substring(0, EinsatzMeldungenToJSON.Length - 3)

        Return EinsatzMeldungenToJSON & "]"

    End Function


    ''' <summary>
    ''' Personal-Zeile aus Paket als PersonalWSclass zurückgeben.
    ''' </summary>
    ''' <param name="S"></param>
    ''' <returns></returns>
    Public Function PaketZeileToPersonalWS(S As String) As PersonalWSclass

        ' Name and unit come from the first two sub-fields. The remaining four are read only when
        ' there are at least six.
        PaketZeileToPersonalWS = New PersonalWSclass

        If (S.Contains(Delimiter)) Then

            Dim PComp As String() = Split(S, Delimiter)
            ' PakNr--Typ--EigenerFunk-(0)--Abschnitt-$--Name--Funktion-PAservCSAS--Bemerkungen

            If UBound(PComp) > 4 Then

                If PComp(5).Contains(Delimiter2) Then

                    Dim PMessage As String() = Split(PComp(5), Delimiter2)
                    PaketZeileToPersonalWS.Name = PMessage(0)
                    PaketZeileToPersonalWS.Einheit = PMessage(1)

                    If UBound(PMessage) > 4 Then
                        PaketZeileToPersonalWS.Funktion = PMessage(2)
                        PaketZeileToPersonalWS.PAmin = PMessage(3)
                        ' Val reads leading digits and gives 0 for text that is not numeric, so
                        ' "12x" becomes 12 and "" becomes 0.
                        PaketZeileToPersonalWS.VA = Val(PMessage(4))
                        PaketZeileToPersonalWS.Bemerkung = PMessage(5)
                    End If

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Liefert alle Personal-Einträge des Einsatzes als JSON-Array zurück.
    ''' </summary>
    ''' <param name="EID">Einsatz-ID</param>
    ''' <returns></returns>
    Public Function EinsatzPersonalToJSON(EID As String) As String

        ' Uses the same scan as EinsatzMeldungenToJSON, selecting type "43" rows and converting
        ' them with PaketZeileToPersonalWS.
        EinsatzPersonalToJSON = "["

        Dim Enr As Integer
        Enr = PaketNr(EID)

        For i = UBound(Paket, 2) To LBound(Paket, 2) Step -1

            If (Paket(Enr, i) IsNot Nothing) AndAlso (Paket(Enr, i) <> "") Then

                Dim MDS As String()
                MDS = Split(Paket(Enr, i), Delimiter)

                If (UBound(MDS) > 4) Then

                    If MDS(3) = "43" Then

                        Dim Personal As PersonalWSclass
                        Personal = PaketZeileToPersonalWS(Paket(Enr, i))
                        EinsatzPersonalToJSON = EinsatzPersonalToJSON & ToJSON(Personal) & "," & vbCrLf

                    End If

                End If

            End If

        Next

        If EinsatzPersonalToJSON.EndsWith("," & vbCrLf) Then EinsatzPersonalToJSON = EinsatzPersonalToJSON.Substring(0, EinsatzPersonalToJSON.Length - 3)

        Return EinsatzPersonalToJSON & "]"


    End Function


    ''' <summary>
    ''' Einheit-Zeile aus Paket als EinheitWSclass zurückgeben.
    ''' </summary>
    ''' <param name="S"></param>
    ''' <returns></returns>
    Public Function PaketZeileToEinheitWS(S As String) As EinheitWSclass

        ' Fills the unit in tiers by sub-field count. Six or more give the basic data, twelve or
        ' more the six status times, fifteen or more the assignment time, transmission time and
        ' AGT, and a sixteenth gives DT_S6. A shorter row leaves the later tiers at their
        ' defaults.
        PaketZeileToEinheitWS = New EinheitWSclass

        If (S.Contains(Delimiter)) Then

            Dim PComp As String() = Split(S, Delimiter)

            If UBound(PComp) > 4 Then

                If PComp(5).Contains(Delimiter2) Then

                    Dim PMessage As String() = Split(PComp(5), Delimiter2)

                    If UBound(PMessage) > 4 Then
                        PaketZeileToEinheitWS.Name = PMessage(0)
                        PaketZeileToEinheitWS.Staerke = PMessage(1)
                        PaketZeileToEinheitWS.Abschnitt = PMessage(2)
                        PaketZeileToEinheitWS.FMS = PMessage(3)
                        PaketZeileToEinheitWS.Info = PMessage(4)
                        PaketZeileToEinheitWS.Km = PMessage(5)
                    End If

                    ' The status times are not in numeric order: S3, S4, S1, S2, S7 and S8 occupy
                    ' sub-fields 6 to 11.
                    If UBound(PMessage) > 10 Then
                        PaketZeileToEinheitWS.DT_S3 = XDate(PMessage(6))
                        PaketZeileToEinheitWS.DT_S4 = XDate(PMessage(7))
                        PaketZeileToEinheitWS.DT_S1 = XDate(PMessage(8))
                        PaketZeileToEinheitWS.DT_S2 = XDate(PMessage(9))
                        PaketZeileToEinheitWS.DT_S7 = XDate(PMessage(10))
                        PaketZeileToEinheitWS.DT_S8 = XDate(PMessage(11))
                    End If

                    If UBound(PMessage) > 13 Then
                        PaketZeileToEinheitWS.DT_Zugeteilt = XDate(PMessage(12))
                        PaketZeileToEinheitWS.DT_Uebermittelt = XDate(PMessage(13))
                        PaketZeileToEinheitWS.AGT = PMessage(14)
                        If UBound(PMessage) > 14 Then PaketZeileToEinheitWS.DT_S6 = XDate(PMessage(15))
                    End If

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Einheit-Zeile aus Paket als EinheitWSclassStr zurückgeben.
    ''' </summary>
    ''' <param name="S"></param>
    ''' <returns></returns>
    Public Function PaketZeileToEinheitWSStr(S As String) As EinheitWSclassStr

        ' Uses the same tiers and positions as PaketZeileToEinheitWS, but returns every time as
        ' text.
        PaketZeileToEinheitWSStr = New EinheitWSclassStr

        If (S.Contains(Delimiter)) Then

            Dim PComp As String() = Split(S, Delimiter)

            If UBound(PComp) > 4 Then

                If PComp(5).Contains(Delimiter2) Then

                    Dim PMessage As String() = Split(PComp(5), Delimiter2)

                    If UBound(PMessage) > 4 Then
                        PaketZeileToEinheitWSStr.Name = PMessage(0)
                        PaketZeileToEinheitWSStr.Staerke = PMessage(1)
                        PaketZeileToEinheitWSStr.Abschnitt = PMessage(2)
                        PaketZeileToEinheitWSStr.FMS = PMessage(3)
                        PaketZeileToEinheitWSStr.Info = PMessage(4)
                        PaketZeileToEinheitWSStr.Km = PMessage(5)
                    End If

                    If UBound(PMessage) > 10 Then
                        ' The K specifier adds offset information according to the value's Kind:
                        ' "Z" for UTC, a numeric offset for local time, and nothing for
                        ' unspecified.
                        PaketZeileToEinheitWSStr.DT_S3 = XDate(PMessage(6)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_S4 = XDate(PMessage(7)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_S1 = XDate(PMessage(8)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_S2 = XDate(PMessage(9)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_S7 = XDate(PMessage(10)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_S8 = XDate(PMessage(11)).ToString("yyyy-MM-ddTHH:mm:ssK")
                    End If

                    If UBound(PMessage) > 13 Then
                        PaketZeileToEinheitWSStr.DT_Zugeteilt = XDate(PMessage(12)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.DT_Uebermittelt = XDate(PMessage(13)).ToString("yyyy-MM-ddTHH:mm:ssK")
                        PaketZeileToEinheitWSStr.AGT = PMessage(14)
                        If UBound(PMessage) > 14 Then PaketZeileToEinheitWSStr.DT_S6 = XDate(PMessage(15)).ToString("yyyy-MM-ddTHH:mm:ssK")
                    End If

                End If

            End If

        End If

    End Function

    ''' <summary>
    ''' Liefert alle Einheit-Eintraege des Einsatzes als JSON-Array zurück.
    ''' </summary>
    ''' <param name="EID">Einsatz-ID</param>
    ''' <returns></returns>
    Public Function EinsatzEinheitenToJSON(EID As String) As String

        ' Selects type "42" rows and uses the string variant, so the JSON carries the time texts
        ' formatted in PaketZeileToEinheitWSStr.
        EinsatzEinheitenToJSON = "["

        Dim Enr As Integer
        Enr = PaketNr(EID)

        For i = UBound(Paket, 2) To LBound(Paket, 2) Step -1

            If (Paket(Enr, i) IsNot Nothing) AndAlso (Paket(Enr, i) <> "") Then

                Dim MDS As String()
                MDS = Split(Paket(Enr, i), Delimiter)

                If (UBound(MDS) > 4) Then

                    If MDS(3) = "42" Then

                        Dim Einheit As EinheitWSclassStr
                        Einheit = PaketZeileToEinheitWSStr(Paket(Enr, i))
                        EinsatzEinheitenToJSON = EinsatzEinheitenToJSON & ToJSON(Einheit) & "," & vbCrLf

                    End If

                End If

            End If

        Next

        If EinsatzEinheitenToJSON.EndsWith("," & vbCrLf) Then EinsatzEinheitenToJSON = EinsatzEinheitenToJSON.Substring(0, EinsatzEinheitenToJSON.Length - 3)

        Return EinsatzEinheitenToJSON & "]"


    End Function

    ''' <summary>
    ''' Alle wichtigen Daten aus dem Paket auslesen und als EinsatzWSclass zurückgeben.
    ''' </summary>
    ''' <param name="EID">Einsatz-ID des Paketes</param>
    ''' <returns></returns>
    Public Function PaketToEinsatzWS(EID As String) As EinsatzWSclass

        ' Starts with only the EID set; every other property keeps its default unless a matching
        ' row is found.
        PaketToEinsatzWS = New EinsatzWSclass With {.EID = EID}

        Dim Enr As Integer
        Enr = PaketNr(EID)

        Dim Pktyp As Integer = 0

        ' Columns are scanned upward, so when a type appears more than once, the value from the
        ' highest column wins.
        For i = LBound(Paket, 2) To UBound(Paket, 2)

            If (Paket(Enr, i) IsNot Nothing) AndAlso (Paket(Enr, i) <> "") Then

                Dim MDS As String()
                MDS = Split(Paket(Enr, i), Delimiter)

                If (UBound(MDS) > 4) Then
                    ' PakNr--Typ--EigenerFunk-(0)--Abschnitt-$--Name--
                    Pktyp = CInt(MDS(3))

                    ' The fourth field holds the numeric type and the sixth field holds the value.
                    ' CInt throws on a type that is not numeric, and types not listed below are
                    ' ignored.
                    Select Case Pktyp

                        Case 10 ' "JSON-Einsatznummer"
                            PaketToEinsatzWS.EinsatzNr = MDS(5)
                        Case 11 ' "JSON-Einsatzort"
                            PaketToEinsatzWS.Ort = MDS(5)
                        Case 12 ' "JSON-Einsatzstrasse"
                            PaketToEinsatzWS.Strasse = MDS(5)
                        Case 13 ' "JSON-Einsatzhausnummer"
                            PaketToEinsatzWS.Hausnummer = MDS(5)
                        Case 14 ' "JSON-Einsatztext"
                            PaketToEinsatzWS.Text = MDS(5)
                        Case 15 ' "JSON-Einsatzstichwort"
                            PaketToEinsatzWS.Stichwort = MDS(5)
                        Case 16 ' "JSON-Einsatzzeitbeginn"
                            PaketToEinsatzWS.ZeitBeginn = CDate(MDS(5)).ToUniversalTime.ToString("s") & "Z"
                        Case 17 ' "JSON-Einsatzzeitende"
                            PaketToEinsatzWS.ZeitEnde = CDate(MDS(5)).ToUniversalTime.ToString("s") & "Z"
                        Case 18 ' "JSON-Einsatzkoordinaten"
                            If MDS(5).Contains(Delimiter2) Then
                                Dim GPS As String()
                                GPS = Split(MDS(5), Delimiter2)
                                ' Coordinates are stored as integers scaled by one million:
                                ' "52123456" becomes 52.123456.
                                PaketToEinsatzWS.ZielN = CDbl(GPS(0)) / 1000000
                                PaketToEinsatzWS.ZielE = CDbl(GPS(1)) / 1000000
                            End If
                        Case 19 ' "JSON-Einsatzkostenpflichtig"
                            PaketToEinsatzWS.Kostenpflichtig = Val(MDS(5))
                        Case 20 ' "JSON-Einsatzlage"
                            PaketToEinsatzWS.Lage = MDS(5)
                        Case 21 ' "JSON-Einsatzmassnahmen"
                            PaketToEinsatzWS.Massnahmen = MDS(5)
                        Case 22 ' "JSON-Einsatzeigentuemer"
                            PaketToEinsatzWS.AdrEigentuemer = MDS(5)
                        Case 23 ' "JSON-Einsatzgeschaedigter"
                            PaketToEinsatzWS.AdrGeschaedigter = MDS(5)
                        Case 24 ' "JSON-Einsatzkostentraeger"
                            PaketToEinsatzWS.AdrKostentraeger = MDS(5)
                        Case 25 ' "JSON-Einsatzentfernung"
                            PaketToEinsatzWS.Entfernung = MDS(5)
                        Case 26 ' "JSON-Einsatzkfzkostentraeger"
                            PaketToEinsatzWS.KfzKostentraeger = MDS(5)
                        Case 27 ' "JSON-Einsatzalarmschleifen"
                            PaketToEinsatzWS.Alarmschleifen = MDS(5)

                        Case 101 ' "JSON-Einsatzsondersignalfahrt"
                            PaketToEinsatzWS.SoSiFahrt = Val(MDS(5))
                        Case 102 ' "JSON-Einsatzwetter"
                            PaketToEinsatzWS.Wetter = MDS(5)
                        Case 103 ' "JSON-Einsatzmeldender"
                            ' With Delimiter2 the value splits into name and phone number; without
                            ' it the whole value is the name.
                            If MDS(5).Contains(Delimiter2) Then
                                Dim Meldender As String()
                                Meldender = Split(MDS(5), Delimiter2)
                                PaketToEinsatzWS.MeldenderName = Meldender(0)
                                PaketToEinsatzWS.MeldenderTelefon = Meldender(1)
                            Else
                                PaketToEinsatzWS.MeldenderName = MDS(5)
                            End If
                        Case 104 ' "JSON-Einsatzlstreferenz"
                            PaketToEinsatzWS.LstReferenz = MDS(5)

                    End Select

                End If

            End If

        Next

    End Function

#End Region


#Region "Web-Socket"


    ''' <summary>
    ''' Generiertes Webseiten-Header für Web-Socket String codiert als Byte-Array.
    ''' </summary>
    ''' <param name="message">Web-Socket String.</param>
    ''' <param name="Type">Web-Socket Type.</param>
    ''' <param name="Masked">Masked. False</param>
    ''' <returns>
    ''' Web-Socket Frame als Byte-Array
    ''' </returns>


    Public Function WSSencodeMessage(message As String, Optional Type As Integer = 1, Optional Masked As Boolean = False) As Byte()

        ' Builds one unfragmented WebSocket frame from the UTF-8 bytes of message. The frame holds
        ' two header bytes, an optional 2 or 8 byte extended length, an optional four-byte mask
        ' key, and then the payload.
        Dim RawData As Byte(), boffset As UInt64

        RawData = System.Text.Encoding.UTF8.GetBytes(message)

        ' Only a four-bit opcode fits beside the FIN bit, so a Type outside 0 to 15 falls back to
        ' 1, a text frame.
        If Type < 0 Or Type > 15 Then Type = 1

        Dim noffset As Integer = 0
        Dim bLength(10) As Byte, bkey(4) As Byte, keyoffset As Integer = 0

        ' Mask-Key anlegen und length auf 4 setzen
        If Masked Then
            keyoffset = 4
            ' Next(1, 254) yields values from 1 to 253 for each mask byte.
            bkey(0) = Globalrandom.Next(1, 254)
            bkey(1) = Globalrandom.Next(1, 254)
            bkey(2) = Globalrandom.Next(1, 254)
            bkey(3) = Globalrandom.Next(1, 254)
            bkey(4) = Globalrandom.Next(1, 254)
        End If

        ' 128 is the FIN bit, so with the default Type 1 the first byte is 129.
        bLength(0) = 128 + Type

        ' Bytes 1-9 für die Länge berechnen 
        If RawData.Length <= 125 Then

            ' Nutzlast kleiner als 126 steht direkt im Längenfeld
            bLength(1) = RawData.Length

            ' The high bit of the second byte is the mask flag; the low seven bits carry the
            ' length or the markers 126 and 127.
            If Masked Then bLength(1) += 128

            noffset = 2

        ElseIf RawData.Length >= 126 AndAlso RawData.Length <= 65535 Then

            ' Nutzlast 126 - 65535 ist in den Feldern 2 und 3 als 2-Byte Integer vorhanden
            bLength(1) = 126

            If Masked Then bLength(1) += 128

            ' Example: 300 bytes give marker 126 followed by 1 and 44, since 300 = 1 × 256 + 44.
            boffset = CULng(RawData.Length)

            ' Feld 2 enthält das höchste Byte, Feld 3 das rechteste Byte
            bLength(2) = (boffset >> 8) And 255
            bLength(3) = boffset And 255

            noffset = 4

        Else

            ' Nutzlast 65536 - (2^63)-1 (maximal Integer) ist in den Feldern 2 bis 9 als 8-Byte Integer vorhanden
            bLength(1) = 127

            If Masked Then bLength(1) += 128

            ' RawData.Length is an Integer, so the four highest of the eight length bytes are
            ' always zero here.
            boffset = CULng(RawData.Length)

            ' Feld 2 enthält das höchste Byte, Feld 9 das rechteste Byte
            bLength(2) = (boffset >> 56) And 255
            bLength(3) = (boffset >> 48) And 255
            bLength(4) = (boffset >> 40) And 255
            bLength(5) = (boffset >> 32) And 255
            bLength(6) = (boffset >> 24) And 255
            bLength(7) = (boffset >> 16) And 255
            bLength(8) = (boffset >> 8) And 255
            bLength(9) = boffset And 255

            noffset = 10

        End If

        ' Gesamtes DAtenpaket zusammenstellen
        Dim databuffer(noffset + RawData.Length + keyoffset - 1) As Byte

        Dim i As Integer
        Dim j As Integer

        ' Header mit Längeninformationen hinzufügen
        j = 0
        ' Only the first noffset bytes of bLength are copied: 2, 4 or 10, depending on the length
        ' tier.
        For i = 0 To noffset - 1
            databuffer(j) = bLength(i)
            j += 1
        Next

        ' Maskierungsbyte hizufügen
        If Masked Then
            ' The key goes directly after the length bytes, so the payload starts at noffset + 4
            ' in a masked frame.
            For i = 0 To 3
                databuffer(j) = bkey(i)
                j += 1
            Next
        End If


        ' Bytes hinzufügen
        For i = 0 To RawData.Length - 1
            ' Solange die Bytes nach der Anzahl der Bytes umkopieren
            databuffer(j) = CByte(RawData(i) Xor bkey(i Mod 4))
            j += 1
        Next

        ' Rückgabe als Byte-Array
        Return databuffer

    End Function


    ''' <summary>
    ''' Uses the same frame layout as the string overload, but takes the payload bytes as given
    ''' instead of UTF-8 encoding a string. Type still defaults to 1.
    ''' </summary>
    Public Function WSSencodeMessage(rawData As Byte(), Optional Type As Integer = 1, Optional Masked As Boolean = False) As Byte()

        Dim boffset As UInt64

        If Type < 0 Or Type > 15 Then Type = 1

        Dim noffset As Integer = 0
        Dim bLength(10) As Byte, bkey(4) As Byte, keyoffset As Integer = 0

        ' Mask-Key anlegen und length auf 4 setzen
        If Masked Then
            keyoffset = 4
            bkey(0) = Globalrandom.Next(1, 254)
            bkey(1) = Globalrandom.Next(1, 254)
            bkey(2) = Globalrandom.Next(1, 254)
            bkey(3) = Globalrandom.Next(1, 254)
            bkey(4) = Globalrandom.Next(1, 254)
        End If

        ' 128 sets FIN, so passing Type 2 yields 130, a binary frame.
        bLength(0) = 128 + Type

        ' Bytes 1-9 für die Länge berechnen 
        If rawData.Length <= 125 Then

            ' Nutzlast kleiner als 126 steht direkt im Längenfeld
            bLength(1) = rawData.Length

            If Masked Then bLength(1) += 128

            noffset = 2

        ElseIf rawData.Length >= 126 AndAlso rawData.Length <= 65535 Then

            ' Nutzlast 126 - 65535 ist in den Feldern 2 und 3 als 2-Byte Integer vorhanden
            bLength(1) = 126

            If Masked Then bLength(1) += 128

            ' Example: 1000 bytes give marker 126 followed by 3 and 232, since 1000 = 3 × 256 +
            ' 232.
            boffset = CULng(rawData.Length)

            ' Feld 2 enthält das höchste Byte, Feld 3 das rechteste Byte
            bLength(2) = (boffset >> 8) And 255
            bLength(3) = boffset And 255

            noffset = 4

        Else

            ' Nutzlast 65536 - (2^63)-1 (maximal Integer) ist in den Feldern 2 bis 9 als 8-Byte Integer vorhanden
            bLength(1) = 127

            If Masked Then bLength(1) += 128

            ' As in the string overload, only the low four of the eight length bytes can be
            ' non-zero.
            boffset = CULng(rawData.Length)

            ' Feld 2 enthält das höchste Byte, Feld 9 das rechteste Byte
            bLength(2) = (boffset >> 56) And 255
            bLength(3) = (boffset >> 48) And 255
            bLength(4) = (boffset >> 40) And 255
            bLength(5) = (boffset >> 32) And 255
            bLength(6) = (boffset >> 24) And 255
            bLength(7) = (boffset >> 16) And 255
            bLength(8) = (boffset >> 8) And 255
            bLength(9) = boffset And 255

            noffset = 10

        End If

        ' Gesamtes DAtenpaket zusammenstellen
        Dim databuffer(noffset + rawData.Length + keyoffset - 1) As Byte

        Dim i As Integer
        Dim j As Integer

        ' Header mit Längeninformationen hinzufügen
        j = 0
        For i = 0 To noffset - 1
            databuffer(j) = bLength(i)
            j += 1
        Next

        ' Maskierungsbyte hizufügen
        If Masked Then
            For i = 0 To 3
                databuffer(j) = bkey(i)
                j += 1
            Next
        End If

        ' Bytes hinzufügen
        For i = 0 To rawData.Length - 1
            ' Solange die Bytes nach der Anzahl der Bytes umkopieren
            databuffer(j) = CByte(rawData(i) Xor bkey(i Mod 4))
            j += 1
        Next

        ' Rückgabe als Byte-Array
        Return databuffer

    End Function


    ''' <summary>
    ''' Builds a ping control frame with the message as payload; 137 is FIN plus opcode 9.
    ''' </summary>
    Public Function WSSencodePing(message As String, Optional Masked As Boolean = False) As Byte()

        ' A control frame's payload length sits in the single length byte, at most 125. Cutting to
        ' 100 characters stays below that when each character encodes to one UTF-8 byte.
        If message.Length > 100 Then message = message.Substring(0, 100)

        Dim RawData As Byte() = System.Text.Encoding.UTF8.GetBytes(message)


        Dim bkey(4) As Byte, keyoffset As Integer = 0

        ' Bei Maskierung length auf 4 setzen
        If Masked Then
            keyoffset = 4
        End If

        ' The upper bound RawData.Length + 1 + keyoffset gives room for two header bytes, the key
        ' slot and the payload.
        Dim NewBuffer(RawData.Length + 1 + keyoffset) As Byte

        '10001001 0000110r

        NewBuffer(0) = 137
        NewBuffer(1) = RawData.Length

        If Masked Then NewBuffer(1) += 128

        If Masked Then
            For i = 0 To 3
                NewBuffer(i + 2) = bkey(i)
            Next
        End If

        ' Payload bytes are copied unchanged after the header and the key slot.
        For i = 0 To RawData.Length - 1
            NewBuffer(i + 2 + keyoffset) = CByte(RawData(i))
        Next

        Return NewBuffer

    End Function


    ''' <summary>
    ''' Uses the same layout as WSSencodePing, with first byte 138, FIN plus opcode 10, the reply
    ''' frame to a ping.
    ''' </summary>
    Public Function WSSencodePong(message As String, Optional Masked As Boolean = False) As Byte()

        If message.Length > 100 Then message = message.Substring(0, 100)

        Dim bkey(4) As Byte, keyoffset As Integer = 0

        ' Mask-Key anlegen und length auf 4 setzen
        If Masked Then
            keyoffset = 4

            bkey(0) = Globalrandom.Next(1, 254)
            bkey(1) = Globalrandom.Next(1, 254)
            bkey(2) = Globalrandom.Next(1, 254)
            bkey(3) = Globalrandom.Next(1, 254)
            bkey(4) = Globalrandom.Next(1, 254)

        End If

        Dim RawData As Byte() = System.Text.Encoding.UTF8.GetBytes(message)
        Dim NewBuffer(RawData.Length + 1 + keyoffset) As Byte

        '10001010 0000110r

        NewBuffer(0) = 138
        NewBuffer(1) = RawData.Length

        ' Sets the mask flag; the four key bytes follow the two header bytes, and the payload
        ' starts at index 2 + keyoffset.
        If Masked Then NewBuffer(1) += 128

        If Masked Then
            For i = 0 To 3
                NewBuffer(i + 2) = bkey(i)
            Next
        End If

        For i = 0 To RawData.Length - 1
            NewBuffer(i + 2 + keyoffset) = CByte(RawData(i))
        Next

        Return NewBuffer

    End Function


#End Region


End Module
