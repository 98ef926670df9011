Imports System.Text.RegularExpressions

Module ModGlobals
    Public StartTime As Date
    ''' <summary>
    ''' LogWrite uses this code page when it appends to mission log files, so enciphered and plain
    ''' log lines are both written as single-byte Windows-1252 text.
    ''' </summary>
    Public EncodingDefault As System.Text.Encoding = System.Text.Encoding.GetEncoding("Windows-1252")
    ''' <summary>
    ''' Shared generator; Encrypt draws its per-message offset character from it, so the same text
    ''' and key encrypt differently on each call.
    ''' </summary>
    Public Globalrandom As New Random
    Public AppVendor As String = "eLION"
    Public AppName As String = "eLION-Server"
    Public LocalPort As Integer = 12001
    ''' <summary>
    ''' Field separator of the pipe-delimited text handled here. LogWrite takes its file name from
    ''' the first field, and DelimX swaps Delimiter for DelimiterR and Delimiter2 for Delimiter2R so
    ''' free text cannot add fields.
    ''' </summary>
    Public Delimiter As Char = "|"c
    ''' <summary>
    ''' Record-separator character (code 30) placed between user name and password in the strings
    ''' read by SplitUserPassword and CheckPassword(UserPass).
    ''' </summary>
    Public Delimiter2 As Char = ChrW(30)
    Public DelimiterR As Char = "/"c
    Public Delimiter2R As Char = "2"c
    ''' <summary>
    ''' Key that LogWrite passes to Encrypt while LogEncrypt is True; logs written with one key read
    ''' back correctly only through Decrypt with the same key.
    ''' </summary>
    Public LogKey As String = "<LOG_KEY>"
    Public SMTPKey As String = "<SMTP_KEY>"
    ''' <summary>
    ''' Controls both whether LogWrite enciphers each line and which extension the file gets:
    ''' LogExtension when True, ".eva" when False.
    ''' </summary>
    Public LogEncrypt As Boolean = True
    Public LogExtension As String = ".elion"
    Public edServerKey As String = "<ED_SERVER_KEY>"
    Public MasterServerKey As String = "<MASTER_SERVER_KEY>"
    Public MasterServerUserName As String = ""
    Public MasterServerPasswort As String = ""
    Public MasterServerAdr As String = ""
    Public MasterServerPort As Integer = 0
    Public TCServerUserName As String = ""
    Public TCServerPasswort As String = ""
    Public TCServerKey As String = ""
    Public TCServerAdr As String = ""
    Public TCServerPort As Integer = 0
    Public TCServerSSL As Boolean = False
    ''' <summary>
    ''' VB array bounds are inclusive, so this declares slots 0 to 4 (five devices); WSSCl below has
    ''' slots 0 to 3.
    ''' </summary>
    Public TCgeraet(4) As TETRAgeraetClass
    Public WSSCl(3) As WSSClClass
    Public SSLCLURL As String = ""
    Public SSLCLJWTURL As String = ""
    ''' <summary>
    ''' Set by UpdateJWTSSLcl and inserted into the authenticate message by JWTdata.
    ''' </summary>
    Public SSLCLJWT As String = ""
    ''' <summary>
    ''' UpdateJWTSSLcl writes 01.01.2000 back here whenever it clears the token, so this start value
    ''' and a cleared token look the same.
    ''' </summary>
    Public SSLCLJWTexp As Date = CDate("01.01.2000 00:00:00")
    Public LoeschCode As String = ""
    Public GeloeschteEinsaetze As String = "$"
    Public AAFServerKey As String = "<AAF_SERVER_KEY>"
    Public AAFUpstreamServerKey As String = "<AAF_UPSTREAM_SERVER_KEY>"
    Public AAFUpstreamUID As String = ""
    ''' <summary>
    ''' 1000 rows by 3001 columns. Column 0 of a used row begins with the mission ID that PaketNr
    ''' searches for, and a row whose column 0 is Nothing counts as free.
    ''' </summary>
    Public Paket(999, 3000) As String
    ''' <summary>
    ''' 1000 mission slots searched by EListeNr; a Nothing entry is a free slot.
    ''' </summary>
    Public EListe(999) As EDokuListeClass
    Public EinsatzListeAktualisiert As Integer = 0
    Public UpdateListViewNeeded As Integer = 0
    Public MaxAlterPaket As Integer = 240
    Public AAFanALLE As Integer = 1
    Public EIDRefColl As New Microsoft.VisualBasic.Collection 'Ersetzte EIDs
    Public EIDCOBRAColl As New Microsoft.VisualBasic.Collection 'COBRA ersetzte EIDs
    ''' <summary>
    ''' Every EMto* lookup walks this list in order and returns on the first match, so when names
    ''' repeat across entries, list order decides the result.
    ''' </summary>
    Public EMColl As New System.Collections.ObjectModel.Collection(Of EMClass)
    Public EMunknownCollChanged As Boolean = False
    Public EMunknownColl As New Microsoft.VisualBasic.Collection 'bei ersetzen gesammlte unbekannte EMs
    Public WDX3EDdict As New Dictionary(Of String, EDokuClass)
    Public WDX3sublist As New List(Of WDX3suborg)
    Public WDX3EDclonedict As New Dictionary(Of String, EDokuClass) 'cloning von nicht belegten Einsatzkategorien

    ''' <summary>
    ''' Matches any text, so a user given this pattern is not narrowed by it.
    ''' </summary>
    Public DefaultRegEx As String = ".*"
    Public UserList As New List(Of EDokuUserClass)
    Public GruppenListe As New List(Of EDokuGruppenListeClass)
    Public ClColl As New List(Of ClientClass)
    ''' <summary>
    ''' Maps a user name to that user's regular expression, as the inline note says; other files
    ''' fill and read it.
    ''' </summary>
    Public dictRegEx As New Dictionary(Of String, String) 'username,regex
    Public dictMailto As New Dictionary(Of String, String) 'key,email
    Public dictMailtoInfo As New Dictionary(Of String, String) 'key,JSON
    Public dictDiveraAlarm As New Dictionary(Of String, String) 'key,divera-key


    Public MailWaitTime As Integer = 1800
    Public SMTPServer As String = ""
    Public SMTPPort As Integer = 25
    Public SMTPUser As String = ""
    Public SMTPPass As String = ""
    Public SMTPFrom As String = "bitteabsenderkonfigurieren@kein3doma1n.de"
    Public SMTPssl As Boolean = True
    Public MailBetreffInfo As String = ""
    Public MailBetreffBericht As String = ""

    Public AktionFile1 As String = ""
    Public AktionFile2 As String = ""
    Public AktionURL1 As String = ""
    Public AktionURL2 As String = ""

    Public eDokuAutoFile As String = ""
    Public eDokuAutoZeit As Date = CDate("01.01.2000 00:00:00")
    Public eDokuXMLDir As String = ""
    Public EinsatzExportFile As String = ""
    Public WDX3EinsatzExportFile As String = ""


    Public XMLAutoLetzterEinsatz As String = ""
    ''' <summary>
    ''' Captured once when the module initializes, so later changes to the system proxy are not
    ''' reflected unless this field is reassigned.
    ''' </summary>
    Public HTTPProxy As Net.IWebProxy = Net.WebRequest.DefaultWebProxy
    Public eMonitorURL As String = "" 'Sonderfälle (RP Stelle xyz)
    Public eMonitorURL2 As String = "" 'Sonderfälle (RP Stelle xyz)
    Public eMonitorURL3 As String = "" 'Sonderfälle (RP Stelle xyz)
    Public eMonitorURL4 As String = "" 'Sonderfälle (RP Stelle xyz)
    Public eMonitorGrPri() As String = {"", "", "", "", ""}
    Public eMonitorGrRW() As String = {"", "", "", "", ""}
    Public eMonitorGrRO() As String = {"", "", "", "", ""}
    Public eMonitor1GrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor2GrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor3GrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor4GrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor1GrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor2GrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor3GrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor4GrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor1GrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor2GrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor3GrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eMonitor4GrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)

    Public NBXURL(10) As String
    Public NBXLast(10) As String
    Public NBXLastTS(10) As Date
    Public UBXURL(10) As String
    Public UBXLast(10) As String
    Public UBXLastTS(10) As Date

    Public TGRbotID(10) As String
    Public TGRchatID(10) As String

    Public eDokuXMLFileGrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eDokuXMLFileGrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eDokuXMLFileGrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eDokuAutoFileGrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eDokuAutoFileGrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public eDokuAutoFileGrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public MasterServerGrPri As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public MasterServerGrRW As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public MasterServerGrRO As String = "" 'Meldegruppe Filter für Senden an Server (nur wenn in Gruppe enthalten)
    Public DemoMode As Integer = 0
    Public DebugMode As Boolean = False


    Public XMLIntervall As Integer = 61321
    Public XMLIntervallAktiv As Integer = 21123

    Public LizenzKey As String = ""
    Public DemoRunTime As Integer = 30

    Public EndPW As String = ""
    ''' <summary>
    ''' Absolute folder under the machine-wide application data directory, ending in a separator so
    ''' file names can be appended directly.
    ''' </summary>
    Public WorkDir As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\eLION\"
    Public FileNameConfig As String = "Server.cfg"
    Public FileNameConfigFull As String = "Server.cfg"
    Public FileNameFMS As String = "FMS.txt"
    Public FileConfigTime As Date = CDate("01.01.2000 00:00:00")
    Public FileFMSTime As Date = CDate("01.01.2000 00:00:00")
    Public LogDir As String = "Logs"
    ''' <summary>
    ''' Relative path, so AccessLogWrite, ErrLogWrite and DebugLogWrite write under the process's
    ''' current directory. It ends with the separator because those methods append only a file name.
    ''' </summary>
    Public LogDirFull As String = "Logs" & IO.Path.DirectorySeparatorChar

    Public AccessLogLevel As Integer = 1 'ALL ; CONNECT, DISCONNECT, ERROR
    Public ConnectionCount As Integer = 0
    Public SystemShutdown As Boolean = False
    Public Const WM_QUERYENDSESSION As Integer = &H11

    ''' <summary>
    ''' VB Collection keyed by FMS code. LoadFzgStatus fills it and SaveFzgStatus enumerates it;
    ''' adding a key that is already present throws.
    ''' </summary>
    Public FMScoll As New Collection

    Public ServerPort As Integer = 0
    Public ServerAdr As String = ""
    Public CruPW As String = ""
    Public AAFLocalPort As Integer = 0
    ''' <summary>
    ''' Slots 0 to 200 hold radio codes with their texts. AddFME fills the first Nothing slot, and
    ''' GetKennungName skips Nothing slots. DME and Fzg below have 11 and 21 slots.
    ''' </summary>
    Public FME(200) As FMEClass
    Public DME(10) As DMEClass
    Public Fzg(20) As FahrzeugClass
    Public EinsatzAkt As New EinsatzClass

    Public GPSOffsetL1 As Integer = 2
    Public GPSOffsetL2 As Integer = 1
    Public GPSOffsetB1 As Integer = 24
    Public GPSOffsetB2 As Integer = 23
    Public SendeFMS As Integer = 1

    Public StatusMaxAlter As Integer = 43200
    Public StatusLetzterTimestamp As Date = Now

    Public PosMaxAlter As Integer = 1800

    Public FMSFilterLand As String = "0123456789ABCDEF"
    Public FMSFilterOrg As String = "0123456789ABCDEF"

    Public UpstreamAAFServerAddr As String = ""
    Public UpstreamAAFServerPort As Integer = 0
    Public UpstreamAAFServerMode As Integer = 0
    Public UpstreamAAFServerStatus As Integer = 0
    Public UpstreamAAFServerConnectTime As Date = CDate("01.01.2000 00:00:00")

    Public HTTPServerPort As String = ""
    Public HTTPServerPW As String = ""
    Public SSLServerPort As Integer = 0
    Public SSLServerCertFile As String = ""
    Public SSLServerCertPW As String = ""
    Public DiveraAlarmKey As String = ""
    Public SendDiveraAlarm As Integer = 0 'Senden von dieser Instanz prüfen
    Public GetDiveraAlarm As Integer = 0 'Empfangen von dieser Instanz prüfen
    Public GetDiveraData As Integer = 0 'Empfangen von dieser Instanz prüfen
    Public DIVERAKey As String = "<DIVERA_KEY>"
    Public FeuerSoftwareKey As String = ""
    Public FSNRMeldung As Integer = 1 'Status messages to fsn connect
    Public SettingLogHTTP As Integer = 0 'Logging auf HTTP Events (debugging)

#Region "Funktionen"
    ''' <summary>
    ''' Initialized with the module: "eSRV" followed by a 4-character GetHash of the doubled machine
    ''' name. It stays the same across restarts as long as the machine name does not change.
    ''' </summary>
    Public EigeneID As String = "eSRV" & GetHash(ComputerSID, 4)


#Region "Hilfsfunktionen"
    ''' <summary>
    ''' Returns the machine name concatenated with itself. For name "PC1" the result is "PC1PC1",
    ''' which gives GetHash a longer input.
    ''' </summary>
    Public Function ComputerSID() As String
        Return My.Computer.Name & My.Computer.Name
    End Function
    ''' <summary>
    ''' Appends one line of T to a per-mission file and swallows every exception, so a failed write
    ''' never reaches the caller. When LogEncrypt is True the whole of T is enciphered with Encrypt
    ''' and LogKey; otherwise T is written as is.
    ''' </summary>
    Public Sub LogWrite(ByVal T As String, Optional ByVal Verz As String = "")
        Dim tx As IO.StreamWriter
        Dim Dateiname As String = "Log.eva"
        ' With no folder given, the default is an "Einsätze" folder under the current directory.
        ' The folder always gets a trailing separator and is created if it is missing, so the file
        ' can be opened directly.
        If Verz = "" Then Verz = My.Computer.FileSystem.CurrentDirectory & IO.Path.DirectorySeparatorChar & "Einsätze" & IO.Path.DirectorySeparatorChar
        If Verz.EndsWith(IO.Path.DirectorySeparatorChar) = False Then Verz &= IO.Path.DirectorySeparatorChar
        If My.Computer.FileSystem.DirectoryExists(Verz) = False Then My.Computer.FileSystem.CreateDirectory(Verz)
        ' Line breaks are removed only for choosing the name, and the file name is the first
        ' pipe-separated field. For example, "E42|Alarm" goes to E42.elion when LogEncrypt is True
        ' and to E42.eva when it is False.
        Dim LogLines() As String = T.Replace(vbCrLf, "").Split(Delimiter)
        If LogEncrypt Then
            If Not LogLines(0) Is Nothing Then
                Dateiname = LogLines(0) & LogExtension
            Else
                Dateiname = "Log" & Format(Now, "yyyyMMdd") & LogExtension
            End If
        Else
            If Not LogLines(0) Is Nothing Then
                Dateiname = LogLines(0) & ".eva"
            Else
                Dateiname = "Log" & Format(Now, "yyyyMMdd") & ".eva"
            End If
        End If
        ' Each call opens the file in append mode, writes one line and closes it, so concurrent
        ' calls for the same mission compete for the file; the second opener fails silently.
        Try
            tx = New IO.StreamWriter(Verz & Dateiname, True, EncodingDefault)
            If LogEncrypt Then
                tx.WriteLine(Encrypt(T, LogKey))
            Else
                tx.WriteLine(T)
            End If
            tx.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Writes one line per event to Access_yyMMdd.log with the time stamp and the five arguments
    ''' separated by semicolons. A semicolon inside any argument therefore adds a column, and any
    ''' I/O error is swallowed.
    ''' </summary>
    Public Sub AccessLogWrite(ByVal xTyp As String, ByVal Text As String, ByVal Username As String, ByVal ClID As String, ByVal IPPort As String)
        Dim tx As IO.StreamWriter
        Dim Dateiname As String = "Access_" & Now.ToString("yyMMdd") & ".log"
        Try
            tx = New IO.StreamWriter(LogDirFull & Dateiname, True, System.Text.Encoding.Default)
            tx.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & ";" & xTyp & ";" & Text & ";" & Username & ";" & ClID & ";" & IPPort)
            tx.Close() : tx.Dispose()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Appends a time-stamped line to the daily ErrorSrv_yyMMdd.log in LogDirFull; other helpers
    ''' here report caught exceptions through it, and its own failures are ignored.
    ''' </summary>
    Public Sub ErrLogWrite(ByVal T As String)
        Dim tx As IO.StreamWriter
        Dim Dateiname As String = "ErrorSrv_" & Now.ToString("yyMMdd") & ".log"
        Try
            tx = New IO.StreamWriter(LogDirFull & Dateiname, True, System.Text.Encoding.Default)
            tx.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & T)
            tx.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Same pattern as ErrLogWrite but writes to the daily Debug_yyMMdd.log file.
    ''' </summary>
    Public Sub DebugLogWrite(ByVal T As String)
        Dim tx As IO.StreamWriter
        Dim Dateiname As String = "Debug_" & Now.ToString("yyMMdd") & ".log"
        Try
            tx = New IO.StreamWriter(LogDirFull & Dateiname, True, System.Text.Encoding.Default)
            tx.WriteLine(Now.ToString("yyyy-MM-dd HH:mm:ss") & " - " & T)
            tx.Close()
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Returns the row whose column 0 starts with EIDx, otherwise the first free row, otherwise -1
    ''' when every row is used. Callers can therefore reuse the result both to find an existing
    ''' packet and to claim a new slot.
    ''' </summary>
    Public Function PaketNr(ByVal EIDx As String) As Integer
        Dim Erster As Integer = -1
        ' The scan runs to the end even after it finds a free row, because a later row may still
        ' hold the requested ID. If rows 0 and 2 are used and row 1 is Nothing, a search for row
        ' 2's ID returns 2, and a search for an unknown ID returns 1.
        For PaketZiel = LBound(Paket, 1) To UBound(Paket, 1)
            If Not Paket(PaketZiel, 0) Is Nothing Then
                ' This is a prefix test: "12" matches a row beginning "123…", and an empty EIDx
                ' matches the first used row.
                If Paket(PaketZiel, 0).StartsWith(EIDx) = True Then Return PaketZiel
            Else
                If Erster < 0 Then Erster = PaketZiel
            End If
        Next
        ' Remains -1 only when all 1000 rows are used and none matched.
        Return Erster
    End Function
    ''' <summary>
    ''' Same search as PaketNr but over EListe and with an exact EID comparison: it returns the
    ''' matching index, else the first Nothing slot, else -1.
    ''' </summary>
    Public Function EListeNr(ByVal EIDx As String) As Integer
        Dim Erster As Integer = -1
        For PaketZiel = LBound(EListe, 1) To UBound(EListe, 1)
            If Not EListe(PaketZiel) Is Nothing Then
                If EListe(PaketZiel).EID = EIDx Then Return PaketZiel
            Else
                If Erster < 0 Then Erster = PaketZiel
            End If
        Next
        Return Erster
    End Function

    ''' <summary>
    ''' Returns the FMS code of the first EM whose NameLEIS, NameELION or Name2 equals EMname, or ""
    ''' when none matches. Any exception during the scan, such as the list changing while it is
    ''' being enumerated, is logged and also gives "".
    ''' </summary>
    Public Function EMtoFMS(ByVal EMname As String) As String
        Try
            For Each tEM As EMClass In EMColl
                ' Entries missing NameLEIS, NameELION or FMS are skipped entirely, even when their
                ' Name2 would match.
                If Not IsNothing(tEM.NameLEIS) AndAlso Not IsNothing(tEM.NameELION) AndAlso Not IsNothing(tEM.FMS) Then
                    If tEM.NameLEIS = EMname Or tEM.NameELION = EMname Then Return tEM.FMS
                    If Not IsNothing(tEM.Name2) AndAlso tEM.Name2 = EMname Then Return tEM.FMS
                End If
            Next
        Catch EX As Exception
            ErrLogWrite("EMtoFMS Name=" & EMname & " EX=" & EX.ToString)
        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Maps an FMS code, any of four ISSIs or Name2 to the entry's FMS code; unlike EMtoFMS it
    ''' returns the input unchanged when nothing matches.
    ''' </summary>
    Public Function EMtoFMS2(ByVal EMname As String) As String
        Try
            For Each tEM As EMClass In EMColl
                ' VB string equality treats Nothing as "", so an empty EMname matches the first
                ' entry that has any of these fields empty or unset and returns that entry's FMS.
                If EMname = tEM.FMS Or EMname = tEM.ISSI1 Or EMname = tEM.ISSI2 Or EMname = tEM.ISSI3 Or EMname = tEM.ISSI4 Or EMname = tEM.Name2 Then Return tEM.FMS
            Next
        Catch EX As Exception
            ErrLogWrite("EMtoFMS2 Name=" & EMname & " EX=" & EX.ToString)
        End Try
        Return EMname
    End Function

    ''' <summary>
    ''' Returns NameELION for the first entry matching any of the four name fields, or "" when no
    ''' entry matches.
    ''' </summary>
    Public Function EMtoELION(ByVal EMname As String) As String
        For Each tEM As EMClass In EMColl
            If tEM.NameLEIS = EMname Or tEM.NameELION = EMname Or tEM.Name2 = EMname Or tEM.Name3 = EMname Then Return tEM.NameELION
        Next
        Return ""
    End Function
    ''' <summary>
    ''' Same lookup as EMtoELION, but falls back to the input name, so the caller always gets a
    ''' displayable name.
    ''' </summary>
    Public Function EMtoELIONnichtLeer(ByVal EMname As String) As String
        For Each tEM As EMClass In EMColl
            If tEM.NameLEIS = EMname Or tEM.NameELION = EMname Or tEM.Name2 = EMname Or tEM.Name3 = EMname Then Return tEM.NameELION
        Next
        Return EMname
    End Function
    ''' <summary>
    ''' Returns the matching EMClass itself; a caller that changes it changes the entry in EMColl.
    ''' </summary>
    Public Function EMtoELIONnichtLeerFull(ByVal EMname As String) As EMClass
        For Each tEM As EMClass In EMColl
            If tEM.NameLEIS = EMname Or tEM.NameELION = EMname Or tEM.Name2 = EMname Or tEM.Name3 = EMname Then Return tEM
        Next
        ' The fallback is a fresh object that is not added to EMColl, so changes to it are lost.
        Dim tEMC As New EMClass With {.NameELION = EMname}
        Return tEMC
    End Function
    ''' <summary>
    ''' Looks up a unit by any of its names or by FMS and returns ISSI1. It returns EMname when no
    ''' entry matches or when the first match has an empty ISSI1.
    ''' </summary>
    Public Function EMtoISSInichtLeer(ByVal EMname As String, Optional ByVal FMS As String = "XXXXXXX") As String
        For Each tEM As EMClass In EMColl
            ' The FMS argument matches only entries whose FMS equals it, so callers that omit it
            ' match by name alone. The first matching entry decides even when its ISSI1 is empty,
            ' and later entries are not examined.
            If tEM.NameLEIS = EMname Or tEM.NameELION = EMname Or tEM.Name2 = EMname Or tEM.Name3 = EMname Or tEM.FMS = FMS Then
                If tEM.ISSI1 <> "" Then Return tEM.ISSI1
                Return EMname
            End If
        Next
        Return EMname
    End Function
    ''' <summary>
    ''' Reverse of EMtoFMS: FMS code to NameELION, returning the FMS code itself when no complete
    ''' entry matches or an exception occurs.
    ''' </summary>
    Public Function FMStoEMELION(ByVal FMS As String) As String
        Try
            For Each EM As EMClass In EMColl
                If Not IsNothing(EM.FMS) AndAlso Not IsNothing(EM.NameELION) Then
                    If EM.FMS = FMS Then Return EM.NameELION
                End If
            Next
        Catch EX As Exception
            ErrLogWrite("FMStoELION FMS=" & FMS & " EX=" & EX.ToString)
        End Try
        Return FMS
    End Function
    ''' <summary>
    ''' Returns the user part of "user&lt;ChrW(30)&gt;password" after trimming, or "" when the
    ''' separator is absent.
    ''' </summary>
    Public Function SplitUserPassword(ByVal UserPass As String) As String
        If UserPass.Contains(Delimiter2) Then
            Dim S() As String = Split(UserPass.Trim, Delimiter2)
            Return S(0)
        End If
        Return ""
    End Function
    ''' <summary>
    ''' Splits the combined string and checks it with the two-argument overload. Contains guarantees
    ''' that S(1) exists, and a missing separator gives 0.
    ''' </summary>
    Public Function CheckPassword(ByVal UserPass As String) As Integer
        If UserPass.Contains(Delimiter2) Then
            Dim S() As String = Split(UserPass.Trim, Delimiter2)
            Return CheckPassword(S(0), S(1))
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Returns the Typ of the user with a case-insensitive name match and an exact password match,
    ''' or 0 when there is none. Duplicate names are all checked, and the last matching one wins.
    ''' </summary>
    Public Function CheckPassword(ByVal User As String, ByVal Pass As String) As Integer
        Dim Found As Integer = 0
        ' With no users loaded, every name and password returns 2 without any comparison.
        If UserList.Count = 0 Then Return 2
        For Each EDokuUser As EDokuUserClass In UserList
            If EDokuUser.Username.ToLower = User.ToLower Then
                If EDokuUser.Password = Pass Then Found = EDokuUser.Typ
            End If
        Next
        Return Found
    End Function
    ''' <summary>
    ''' Case-insensitive name lookup that returns the first match. With NoEmpty it returns a new
    ''' placeholder user built from fixed "$" strings instead of Nothing, so callers can read
    ''' members without a null check.
    ''' </summary>
    Public Function GetUser(ByVal Username As String, Optional ByVal NoEmpty As Boolean = False) As EDokuUserClass
        For Each User In UserList
            If User.Username.ToLower = Username.ToLower Then Return User
        Next
        If NoEmpty = True Then Return New EDokuUserClass("$$$$$", "$$$$$", 1, "XXX$$$$")
        Return Nothing
    End Function


    ''' <summary>
    ''' Returns the field at zero-based Ind. S = "a|b", Ind = 1, Delim = "|" gives "b". Text without
    ''' the delimiter gives "" even for Ind 0, and an index past the end also gives "".
    ''' </summary>
    Public Function GetElem(ByVal S As String, ByVal Ind As Integer, ByVal Delim As String) As String
        If S Is Nothing Then Return ""
        If S.Contains(Delim) = True Then
            Dim tmp() As String = Split(S, Delim)
            ' A negative Ind passes this test, because UBound is at least 0 here, and then
            ' indexing throws.
            If UBound(tmp) >= Ind Then Return tmp(Ind)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Decodes a fixed set of percent escapes by plain replacement, in an order that prevents one
    ''' replacement from damaging another.
    ''' </summary>
    Public Function URL2Text(ByVal S As String) As String
        ' Two-byte UTF-8 sequences are replaced before the single-byte Latin-1 codes: otherwise
        ' "%C2%A7" would first become "%C2§" through the "%A7" rule. CompareMethod.Text makes the
        ' hex digits case-insensitive.
        S = Replace(S, "%C2%B0", "°", , , CompareMethod.Text)
        S = Replace(S, "%C2%B2", "²", , , CompareMethod.Text)
        S = Replace(S, "%C2%B3", "³", , , CompareMethod.Text)
        S = Replace(S, "%C2%BF", "¿", , , CompareMethod.Text)
        S = Replace(S, "%E2%82%AC", "€", , , CompareMethod.Text)
        S = Replace(S, "%C2%A7", "§", , , CompareMethod.Text)
        S = Replace(S, "%C3%9F", "ß", , , CompareMethod.Text)
        S = Replace(S, "%C3%A4", "ä", , , CompareMethod.Text)
        S = Replace(S, "%C3%B6", "ö", , , CompareMethod.Text)
        S = Replace(S, "%C3%BC", "ü", , , CompareMethod.Text)
        S = Replace(S, "%C3%84", "Ä", , , CompareMethod.Text)
        S = Replace(S, "%C3%96", "Ö", , , CompareMethod.Text)
        S = Replace(S, "%C3%9C", "Ü", , , CompareMethod.Text)
        ' Single-byte Latin-1 forms, decoded only after the UTF-8 forms are gone.
        S = Replace(S, "%A7", "§", , , CompareMethod.Text)
        S = Replace(S, "%E4", "ä", , , CompareMethod.Text)
        S = Replace(S, "%F6", "ö", , , CompareMethod.Text)
        S = Replace(S, "%FC", "ü", , , CompareMethod.Text)
        S = Replace(S, "%DF", "ß", , , CompareMethod.Text)
        S = Replace(S, "%C4", "Ä", , , CompareMethod.Text)
        S = Replace(S, "%D6", "Ö", , , CompareMethod.Text)
        S = Replace(S, "%DC", "Ü", , , CompareMethod.Text)
        S = Replace(S, "%23", "#")
        S = Replace(S, "%20", " ")
        S = Replace(S, "%21", "!", , , CompareMethod.Text)  '!
        ' Plus becomes a space before "%2B" is decoded, so an encoded plus survives as "+".
        S = Replace(S, "+", " ")
        S = Replace(S, "%27", "'", , , CompareMethod.Text) '
        S = Replace(S, "%28", "(", , , CompareMethod.Text)
        S = Replace(S, "%29", ")", , , CompareMethod.Text)
        S = Replace(S, "%2A", "*", , , CompareMethod.Text)  '*
        S = Replace(S, "%2B", "+", , , CompareMethod.Text)  '+
        S = Replace(S, "%2C", ",", , , CompareMethod.Text)  ',
        S = Replace(S, "%2F", "/", , , CompareMethod.Text)  '/
        S = Replace(S, "%3A", ":", , , CompareMethod.Text)  ':
        S = Replace(S, "%3B", ";", , , CompareMethod.Text)
        S = Replace(S, "%26", "&")  '&
        S = Replace(S, "%3C", "<")
        S = Replace(S, "%3D", "=")
        S = Replace(S, "%3E", ">")
        S = Replace(S, "%3F", "?", , , CompareMethod.Text) '?
        S = Replace(S, "%40", "@")  '@
        S = Replace(S, "%5B", "[", , , CompareMethod.Text)  '[
        S = Replace(S, "%5C", "\", , , CompareMethod.Text)  '\
        S = Replace(S, "%5D", "]", , , CompareMethod.Text)  ']
        S = Replace(S, "%5E", "^", , , CompareMethod.Text)  '^
        S = Replace(S, "%5F", "_", , , CompareMethod.Text)  '_
        S = Replace(S, "%60", "'", , , CompareMethod.Text)  '`
        S = Replace(S, "%7B", "{", , , CompareMethod.Text)  '{
        S = Replace(S, "%7C", "|", , , CompareMethod.Text)
        S = Replace(S, "%7D", "}", , , CompareMethod.Text)  '}
        S = Replace(S, "%7E", "~", , , CompareMethod.Text)  '~
        S = Replace(S, "%24", "$")  '$
        S = Replace(S, "%0D", vbCr)
        S = Replace(S, "%0A", vbLf)
        S = Replace(S, "%22", Chr(34))
        ' "%25" is decoded last, so "%2541" becomes "%41" rather than being decoded a second time
        ' into another character.
        S = Replace(S, "%25", "%")
        ' VB Replace returns Nothing for a Nothing input, so this guarantees a non-null result.
        If IsNothing(S) = True Then S = ""
        Return S
    End Function
    Public Function JSON2Text(ByVal S As String) As String
        S = Replace(S, "\u00b0", "°", , , CompareMethod.Text)
        S = Replace(S, "\u0026", "&")  '&
        S = Replace(S, "\u003c", "<")  '<
        S = Replace(S, "\u003d", "=")  '=
        S = Replace(S, "\u003e", ">")  '>
        S = Replace(S, "\" & Chr(34), Chr(34))
        Return S
    End Function
    ''' <summary>
    ''' Percent-encodes for form-style query values, writing a space as "+". The ä/ö/ü, ß, ° and the
    ''' listed accented letters become UTF-8 escapes, and other non-ASCII characters pass through
    ''' raw.
    ''' </summary>
    Public Function FixURL(ByVal S As String) As String

        ' "%" is escaped first so the escapes added below are not escaped again.
        S = Replace(S, "%", "%25")
        S = Replace(S, "°", "%C2%B0")
        S = Replace(S, "ß", "%C3%9F")
        S = Replace(S, "ä", "%C3%A4")
        S = Replace(S, "ö", "%C3%B6")
        S = Replace(S, "ü", "%C3%BC")
        S = Replace(S, "Ä", "%C3%84")
        S = Replace(S, "Ö", "%C3%96")
        S = Replace(S, "Ü", "%C3%9C")
        S = Replace(S, "à", "%C3%A0")
        S = Replace(S, "á", "%C3%A1")
        S = Replace(S, "è", "%C3%A8")
        S = Replace(S, "é", "%C3%A9")
        ' "+" is encoded before spaces turn into "+". "a b+c" therefore becomes "a+b%2Bc", and the
        ' two remain distinguishable.
        S = Replace(S, "+", "%2B")
        S = Replace(S, ",", "%2C")
        S = Replace(S, " ", "+")
        S = Replace(S, ":", "%3A")
        S = Replace(S, "/", "%2F")
        S = Replace(S, "!", "%21")  '!
        S = Replace(S, "#", "%23")
        S = Replace(S, "&", "%26")  '&
        S = Replace(S, "'", "%27")  '
        S = Replace(S, "(", "%28")
        S = Replace(S, ")", "%29")
        S = Replace(S, "<", "%3C")
        S = Replace(S, "=", "%3D")
        S = Replace(S, ">", "%3E")
        S = Replace(S, "?", "%3F")  '?
        S = Replace(S, "@", "%40")  '@
        S = Replace(S, "[", "%5B")  '[
        S = Replace(S, "\", "%5C")  '\
        S = Replace(S, "]", "%5D")  ']
        S = Replace(S, "^", "%5E")  '^
        S = Replace(S, "{", "%7B")  '{
        S = Replace(S, "|", "%7C")
        S = Replace(S, "}", "%7D")  '}
        S = Replace(S, "~", "%7E")  '~
        S = Replace(S, vbCr, "%0D")
        S = Replace(S, vbLf, "%0A")
        S = Replace(S, Chr(34), "%22")
        Return S
    End Function
    ''' <summary>
    ''' Identical to FixURL except for spaces, which become "%20" instead of "+" as path segments
    ''' require: "a b+c" becomes "a%20b%2Bc".
    ''' </summary>
    Public Function FixURLpath(ByVal S As String) As String

        S = Replace(S, "%", "%25")
        S = Replace(S, "°", "%C2%B0")
        S = Replace(S, "ß", "%C3%9F")
        S = Replace(S, "ä", "%C3%A4")
        S = Replace(S, "ö", "%C3%B6")
        S = Replace(S, "ü", "%C3%BC")
        S = Replace(S, "Ä", "%C3%84")
        S = Replace(S, "Ö", "%C3%96")
        S = Replace(S, "Ü", "%C3%9C")
        S = Replace(S, "à", "%C3%A0")
        S = Replace(S, "á", "%C3%A1")
        S = Replace(S, "è", "%C3%A8")
        S = Replace(S, "é", "%C3%A9")
        S = Replace(S, "+", "%2B")
        S = Replace(S, ",", "%2C")
        S = Replace(S, " ", "%20")
        S = Replace(S, ":", "%3A")
        S = Replace(S, "/", "%2F")
        S = Replace(S, "!", "%21")  '!
        S = Replace(S, "#", "%23")
        S = Replace(S, "&", "%26")  '&
        S = Replace(S, "'", "%27")  '
        S = Replace(S, "(", "%28")
        S = Replace(S, ")", "%29")
        S = Replace(S, "<", "%3C")
        S = Replace(S, "=", "%3D")
        S = Replace(S, ">", "%3E")
        S = Replace(S, "?", "%3F")  '?
        S = Replace(S, "@", "%40")  '@
        S = Replace(S, "[", "%5B")  '[
        S = Replace(S, "\", "%5C")  '\
        S = Replace(S, "]", "%5D")  ']
        S = Replace(S, "^", "%5E")  '^
        S = Replace(S, "{", "%7B")  '{
        S = Replace(S, "|", "%7C")
        S = Replace(S, "}", "%7D")  '}
        S = Replace(S, "~", "%7E")  '~
        S = Replace(S, vbCr, "%0D")
        S = Replace(S, vbLf, "%0A")
        S = Replace(S, Chr(34), "%22")
        Return S
    End Function

    ''' <summary>
    ''' Escapes the four characters that matter in XML text and double-quoted attributes;
    ''' apostrophes are left as they are.
    ''' </summary>
    Public Function FixXML(ByVal S As String) As String

        ' "&" goes first, so the ampersands of "&lt;" and the other entities added afterwards are
        ' not escaped again.
        S = Replace(S, "&", "&amp;")
        S = Replace(S, "<", "&lt;")
        S = Replace(S, ">", "&gt;")
        S = Replace(S, Chr(34), "&quot;")
        Return S
    End Function
    ''' <summary>
    ''' Escapes backslash, tab, line breaks and double quotes for embedding inside a JSON string
    ''' literal; other control characters are not escaped.
    ''' </summary>
    Public Function FixJSON(ByVal S As String) As String
        S = Replace(S, "\", "\\")
        S = Replace(S, vbTab, "\t")
        ' CRLF is handled before CR and LF alone, so a Windows line break becomes a single "\n"
        ' rather than "\r\n".
        S = Replace(S, vbCrLf, "\n")
        S = Replace(S, vbCr, "\r")
        S = Replace(S, vbLf, "\n")
        S = Replace(S, Chr(34), "\" & Chr(34))
        Return S
    End Function
    ''' <summary>
    ''' Waits about TenMS × 10 ms in 10 ms steps and pumps the message loop after each step, so
    ''' forms stay responsive. Sleep(100) takes at least one second, and zero or a negative value
    ''' returns at once.
    ''' </summary>
    Public Sub Sleep(ByVal TenMS As Integer)
        For i As Integer = 1 To TenMS
            Threading.Thread.Sleep(10)
            My.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Recreates FzgStatus.eva in the current directory and serializes each vehicle in FMScoll one
    ''' after another into the same stream. Only vehicles whose ZeitStatus is less than 200 hours
    ''' old are written, and any error is swallowed.
    ''' </summary>
    Public Sub SaveFzgStatus()
        Dim fs As IO.FileStream
        Try
            fs = New IO.FileStream("FzgStatus.eva", IO.FileMode.Create)
            Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
            For Each Fzg As FahrzeugClass In FMScoll
                ' The save limit of 200 hours is wider than the 96-hour limit LoadFzgStatus
                ' applies, so a vehicle last reported 150 hours ago is saved but dropped on the
                ' next load.
                If Now.Subtract(Fzg.ZeitStatus).TotalHours < 200 Then bf.Serialize(fs, Fzg)
            Next
            fs.Close()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Deserializes objects until the stream ends and adds each vehicle younger than 96 hours to
    ''' FMScoll under its FMS code. FMScoll is not cleared first, and an empty or newly created file
    ''' adds nothing.
    ''' </summary>
    Public Sub LoadFzgStatus()
        Try
            Dim fs As IO.FileStream = New IO.FileStream("FzgStatus.eva", IO.FileMode.OpenOrCreate)
            Try
                Dim bf As New Runtime.Serialization.Formatters.Binary.BinaryFormatter
                Dim tmp As Object
                While fs.Position < fs.Length
                    tmp = bf.Deserialize(fs)
                    If Not tmp Is Nothing Then
                        Dim tF As FahrzeugClass = tmp
                        ' If the FMS key already exists, Add throws, which sends control to the
                        ' handler that deletes the file. Vehicles added before that point stay in
                        ' FMScoll.
                        If Now.Subtract(tF.ZeitStatus).TotalHours < 96 Then FMScoll.Add(tF, tF.FMS)
                    End If
                End While
                fs.Close()
            Catch ex As Exception
                ' On any read or format error the file is closed and deleted, so the next start
                ' begins without stored vehicles instead of failing again.
                Try
                    fs.Close()
                    My.Computer.FileSystem.DeleteFile("FzgStatus.eva")
                Catch ex2 As Exception

                End Try
            End Try
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Makes free text safe to embed in delimited messages: "a|b" becomes "a/b". Nothing becomes
    ''' "".
    ''' </summary>
    Public Function DelimX(ByVal Txt As String) As String
        If Txt Is Nothing Then Return ""
        Return Txt.Replace(Delimiter, DelimiterR).Replace(Delimiter2, Delimiter2R)
    End Function
    ''' <summary>
    ''' Returns the text between the first Von and the last Bis after it. For
    ''' "&lt;a&gt;1&lt;/a&gt;&lt;a&gt;2&lt;/a&gt;" with "&lt;a&gt;" and "&lt;/a&gt;" the result is
    ''' "1&lt;/a&gt;&lt;a&gt;2". It returns "" when either marker is missing or S is Nothing.
    ''' </summary>
    Public Function XtractXML(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        Try
            If S.Contains(Von) = True Then
                Dim Index As Integer = InStr(S, Von)
                ' InStr is 1-based, so Index + Len(Von) - 1 is the 0-based position just after
                ' Von.
                S = S.Substring(Index + Len(Von) - 1)
                If S.Contains(Bis) = True Then
                    ' InStrRev picks the last Bis, so nested or repeated elements stay inside the
                    ' result.
                    Dim Index2 As Integer = InStrRev(S, Bis)
                    S = S.Substring(0, Index2 - 1)
                    Return S
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception

        End Try
        Return ""
    End Function
    ''' <summary>
    ''' Collects every Von…Bis pair from left to right, trimmed. "&lt;a&gt;1&lt;/a&gt;&lt;a&gt; 2
    ''' &lt;/a&gt;" with "&lt;a&gt;" and "&lt;/a&gt;" gives ["1", "2"], and no pairs give an empty
    ''' list.
    ''' </summary>
    Public Function XtractXMLall(ByVal S As String, ByVal Von As String, ByVal Bis As String) As List(Of String)
        Dim Retval As New List(Of String)
        If S.Contains(Von) = True And S.Contains(Bis) = True Then
            Do While S.Contains(Von) = True And S.Contains(Bis) = True
                Dim Index As Integer = InStr(S, Von)
                S = S.Substring(Index + Len(Von) - 1)
                Dim Index2 As Integer = InStr(S, Bis)
                Dim Fund As String = S.Substring(0, Index2 - 1)
                Retval.Add(Fund.Trim)
                ' Moves past the closing marker, so the next pass starts after the pair it just
                ' took.
                S = S.Substring(Index2 + Bis.Length - 1)
            Loop
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Returns the text after the first Von up to the first Bis, or up to the end when Bis is
    ''' missing. When Von is missing, S is returned unchanged.
    ''' </summary>
    Public Function XtractFirst(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        If S.Contains(Von) = True Then
            Dim Index As Integer = InStr(S, Von)
            S = S.Substring(Index + Len(Von) - 1)
            If S.Contains(Bis) = True Then
                Dim Index2 As Integer = InStr(S, Bis)
                S = S.Substring(0, Index2 - 1)
            End If
            Return S
        Else
            Return S
        End If
    End Function
    ''' <summary>
    ''' Same as XtractFirst except that it returns "" when Von is missing, so callers can tell "not
    ''' found" from a value.
    ''' </summary>
    Public Function XtractFirstLeer(ByVal S As String, ByVal Von As String, ByVal Bis As String) As String
        Dim T As String = ""
        If S.Contains(Von) = True Then
            Dim Index As Integer = InStr(S, Von)
            S = S.Substring(Index + Len(Von) - 1)
            If S.Contains(Bis) = True Then
                Dim Index2 As Integer = InStr(S, Bis)
                S = S.Substring(0, Index2 - 1)
            End If
            Return T & S
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Handler shaped for the session-ended system event: it marks a shutdown unless the session
    ''' ended by logoff and an end password is set.
    ''' </summary>
    Public Sub OnShutdown(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndedEventArgs)
        SystemShutdown = True
        If e.Reason = Microsoft.Win32.SessionEndReasons.Logoff And EndPW.Trim <> "" Then SystemShutdown = False
    End Sub
    ''' <summary>
    ''' Same rule for the session-ending event, which fires before the session actually ends.
    ''' </summary>
    Public Sub OnShuttingdown(ByVal sender As Object, ByVal e As Microsoft.Win32.SessionEndingEventArgs)
        SystemShutdown = True
        If e.Reason = Microsoft.Win32.SessionEndReasons.Logoff And EndPW.Trim <> "" Then SystemShutdown = False
    End Sub

    ''' <summary>
    ''' Returns the file's MD5 as 32 lowercase hex characters, or "" when the file does not exist.
    ''' </summary>
    Function getFileMd5(ByVal theFile As String) As String
        If My.Computer.FileSystem.FileExists(theFile) = False Then Return ""
        Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider
        Dim fs As New System.IO.FileStream(theFile, IO.FileMode.Open, IO.FileAccess.Read)
        Dim result() As Byte
        result = md5.ComputeHash(fs)
        fs.Close() : fs.Dispose()
        Return ByteArrayToString(result)
    End Function

    ''' <summary>
    ''' Two hex digits per byte, lowercase: {&amp;HAB, &amp;H01} gives "ab01".
    ''' </summary>
    Public Function ByteArrayToString(ByVal arrInput() As Byte) As String
        Dim sb As New System.Text.StringBuilder(arrInput.Length * 2)
        For i As Integer = 0 To arrInput.Length - 1
            sb.Append(arrInput(i).ToString("X2"))
        Next
        Return sb.ToString().ToLower
    End Function
    ''' <summary>
    ''' Decodes a few HTML entities; "&amp;quot;" becomes an apostrophe rather than a double quote.
    ''' </summary>
    Public Function HTMLtoText(ByVal S As String) As String
        S = Replace(S, "&gt;", ">")
        S = Replace(S, "&lt;", "<")
        S = Replace(S, "&quot;", "'")
        S = Replace(S, "&#039;", "'")
        S = Replace(S, "&amp;", "&") 'immer als letztes ersetzen (manchmal ist aus & bereits  &amp;  geworden)
        ' Appending a space before trimming turns a Nothing result from Replace into "", and
        ' surrounding whitespace is removed.
        Return Trim(S & " ")
    End Function
    ''' <summary>
    ''' Deterministic short digest: characters are spread over L buckets and each bucket is mapped
    ''' to one character of the Werte alphabet. Equal input and L always give the same L characters.
    ''' </summary>
    Public Function GetHash(ByVal S As String, ByVal L As Integer) As String
        Dim Werte As String = "Wa8b9ocFdjkl4mn6rAiVstZuvw7xyzAhUB0gpGHTTI1JKqLMfENO3PQDR2SeCXYZ"
        Dim Varcheck(L) As Integer
        Dim CheckBez As Integer
        Dim Retval As String = ""
        ' Empty input is replaced by a fixed string of zeros, so every empty input gives the same
        ' hash.
        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4
        Dim z As Integer = L
        For i = 0 To z
            ' A short input is doubled until it has at least L characters: with L = 4, "AB"
            ' becomes "ABAB".
            If S.Length < L Then S &= S
        Next
        For i As Integer = 0 To S.Length - 1
            CheckBez = i Mod L
            ' Each character adds its code, its bucket number, L and the total length to bucket i
            ' Mod L. For "ABAB" with L = 4, bucket 0 adds 65 + 0 + 4 + 4 = 73 before the reduction
            ' modulo the alphabet length.
            Varcheck(CheckBez) += Asc(S.Substring(i, 1)) + CheckBez + L + S.Length
            Varcheck(CheckBez) = Varcheck(CheckBez) Mod Werte.Length
        Next
        For i = 0 To L - 1
            Retval &= Werte.Substring(Varcheck(i), 1)
        Next
        Return Retval
    End Function
    ''' <summary>
    ''' Same algorithm as GetHash but with an alphabet supplied by the caller; an alphabet shorter
    ''' than two characters is replaced by the hex digits.
    ''' </summary>
    Public Function GetHash2(ByVal S As String, ByVal L As Integer, ByVal locWerte As String) As String
        If locWerte.Length < 2 Then locWerte = "0123456789ABCDEF"
        Dim Varcheck(L) As Integer
        Dim CheckBez As Integer
        Dim Retval As String = ""
        If S.Length = 0 Then S = "0000000000000000000"
        If L < 1 Then L = 4
        Dim z As Integer = L
        For i = 0 To z
            If S.Length < L Then S &= S
        Next
        For i As Integer = 0 To S.Length - 1
            CheckBez = i Mod L
            Varcheck(CheckBez) += Asc(S.Substring(i, 1)) + CheckBez + L + S.Length
            Varcheck(CheckBez) = Varcheck(CheckBez) Mod locWerte.Length
        Next
        For i = 0 To L - 1
            Retval &= locWerte.Substring(Varcheck(i), 1)
        Next
        Return Retval
    End Function

    ''' <summary>
    ''' Serializes any object with JavaScriptSerializer, including its public properties.
    ''' </summary>
    Public Function ToJSON(ByVal S As Object) As String
        Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
        Return ser.Serialize(S)
    End Function


    ''' <summary>
    ''' Writes value in base 63, least significant digit first, then pads with "_" to sLen (at most
    ''' six pads). For 100: 100 Mod 63 = 37 gives "A", 100 \ 63 = 1 gives "1", and padding gives
    ''' "A1_".
    ''' </summary>
    Public Function IntToString(ByVal value As Integer, Optional ByVal sLen As Integer = 3) As String
        Dim baseChars As Char() = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ".ToCharArray()
        Dim result As String = String.Empty
        Dim targetBase As Integer = baseChars.Length
        Do
            ' The loop runs at least once, so 0 becomes "0" and then "0__".
            result += baseChars(value Mod targetBase)
            value = value \ targetBase
        Loop While value > 0
        ' Values of 63³ = 250047 or more need more than three digits, so the result is longer than
        ' sLen.
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        If result.Length < sLen Then result &= "_"
        Return result
    End Function
    ''' <summary>
    ''' Inverse of IntToString: the padding "_" is removed and the digits are read least significant
    ''' first. "A1_" gives 37 × 1 + 1 × 63 = 100, and an empty or all-underscore string gives 0.
    ''' </summary>
    Public Function StringToInt(ByVal value As String) As Integer
        Dim ZeichenKette As String = "0123456789-abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ"
        Dim Base As Integer = ZeichenKette.Length
        Dim Sum As Integer = 0
        Dim Stelle As Integer = 0
        value = value.Replace("_", "")
        If value.Length = 0 Then Return 0
        For n = 0 To Len(value) - 1
            ' A character outside the alphabet makes InStr return 0, so that digit counts as -1.
            Stelle = InStr(ZeichenKette, value.Substring(n, 1)) - 1
            Sum += CInt(Base ^ n * Stelle)
        Next
        Return Sum
    End Function
#End Region

    ''' <summary>
    ''' Reads either a date/time string or the six-character code from XDate(Date); blank or
    ''' unrecognised input gives the base date 01.01.2000.
    ''' </summary>
    Public Function XDate(ByVal DateStr As String) As Date
        Dim Tag0 As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return Tag0
        If DateStr.Contains(":") = True Then
            Dim tmp1 As Date = Now
            Try
                ' A failed parse falls back to the current time rather than raising.
                tmp1 = Date.Parse(DateStr)
            Catch ex As Exception
                tmp1 = Now
            End Try
            ' A time without a date, such as "14:30", is joined to the date part of the parsed
            ' value (today, for a bare time) to give a full date and time.
            If DateStr.Contains(".") = False Then
                Tag0 = Now
                Try
                    Tag0 = CDate(tmp1.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch ex As Exception
                    Tag0 = Now
                End Try
                Return Tag0
            End If
            Return tmp1
        End If

        ' The first three characters count days after 01.01.2000 and the last three count seconds
        ' into that day. "A1_A1_" is 100 days plus 100 seconds, 10.04.2000 00:01:40.
        If DateStr.Length = 6 Then
            Tag0 = Tag0.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Tag0 = Tag0.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            Return Tag0
        End If

        Return CDate("01.01.2000 00:00:00")
    End Function
    ''' <summary>
    ''' Same parsing as XDate(String), but parse failures return defaultTag instead of the current
    ''' time; blank input still returns the base date.
    ''' </summary>
    Public Function XDate(ByVal DateStr As String, ByVal defaultTag As Date) As Date
        Dim Tag0 As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return Tag0
        If DateStr.Contains(":") = True Then
            Dim tmp1 As Date = defaultTag
            Try
                tmp1 = Date.Parse(DateStr)
            Catch ex As Exception
                tmp1 = defaultTag
            End Try
            If DateStr.Contains(".") = False Then
                Tag0 = Now
                Try
                    Tag0 = CDate(tmp1.ToString("dd.MM.yyyy") & " " & DateStr)
                Catch ex As Exception
                    Tag0 = defaultTag
                End Try
                Return Tag0
            End If
            Return tmp1
        End If

        If DateStr.Length = 6 Then
            Tag0 = Tag0.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Tag0 = Tag0.AddSeconds(StringToInt(DateStr.Substring(3, 3)))
            Return Tag0
        End If

        Return CDate("01.01.2000 00:00:00")
    End Function
    ''' <summary>
    ''' Encodes a date as three base-63 day digits and three base-63 second digits counted from
    ''' 01.01.2000. 01.01.2001 00:01:40 is 366 days ("O5_") plus 100 seconds ("A1_"), giving
    ''' "O5_A1_".
    ''' </summary>
    Public Function XDate(ByVal Value As Date) As String
        Dim Retval As String = ""
        ' Every date in the year 2000 encodes to "", which XDate(String) reads back as 01.01.2000.
        If Value.Year = 2000 Then Return Retval
        ' Seconds within the day are rebuilt from the span's hours, minutes and seconds, so at
        ' most 86399, which fits in three digits.
        Dim Seka As Integer = (Value.Subtract(CDate("01.01.2000 00:00:00")).Hours * 3600) + (Value.Subtract(CDate("01.01.2000 00:00:00")).Minutes * 60) + Value.Subtract(CDate("01.01.2000 00:00:00")).Seconds
        Retval = IntToString((Value.Subtract(CDate("01.01.2000 00:00:00"))).Days, 3) & IntToString(Seka, 3)
        Return Retval
    End Function
    ''' <summary>
    ''' Turns a six-character date code into text using DateFormat, by default the time of day:
    ''' "O5_A1_" gives "00:01". Blank input gives "", and text containing ":" or of any other length
    ''' is returned unchanged.
    ''' </summary>
    Public Function XDateStr(ByVal DateStr As String, Optional ByVal DateFormat As String = "HH:mm") As String
        Dim Tag0 As Date = CDate("01.01.2000 00:00:00")
        If DateStr.Trim = "" Then Return ""
        If DateStr.Contains(":") = True Then Return DateStr
        If DateStr.Length = 6 Then
            Tag0 = Tag0.AddDays(StringToInt(DateStr.Substring(0, 3)))
            Return Tag0.AddSeconds(StringToInt(DateStr.Substring(3, 3))).ToString(DateFormat)
        End If
        Return DateStr
    End Function
    ''' <summary>
    ''' Shift cipher over character codes 28–126. The output starts with one random offset
    ''' character, dKey, and each character in range becomes (c − 28 + key byte + dKey) Mod 98 + 28.
    ''' </summary>
    Public Function Encrypt(ByVal Text As String, ByVal Key As String) As String
        ' An empty key or text returns the input without the offset character; Decrypt returns
        ' such input unchanged too.
        If Key.Length = 0 Or Text.Length = 0 Then Return Text
        Dim cryptKey As Byte() = System.Text.Encoding.ASCII.GetBytes(Key) 'Schlüssel aus dem String ermitteln
        Dim MinChar As Byte = 28 '32=space (34=")
        Dim MaxChar As Byte = 126 '~

        Dim diffChar As Byte = MaxChar - MinChar
        Dim intCharacter As Integer
        ' Random.Next excludes its upper bound, so the offset character is code 28 to 125.
        Dim dKey As Integer = Globalrandom.Next(CInt(MinChar), CInt(MaxChar))
        Dim encStr As String = Chr(dKey)

        For I As Integer = 0 To Text.Length - 1
            intCharacter = Asc(Text.Substring(I, 1))
            If intCharacter >= MinChar And intCharacter <= MaxChar Then
                intCharacter -= CInt(MinChar)
                ' Example with key "K" (75), dKey 40 and "A" (65): 37 + 75 + 40 = 152, Mod 98
                ' gives 54, plus 28 gives 82, "R". The key bytes repeat every key length.
                encStr &= Chr(CInt((CInt(intCharacter) + CInt(cryptKey(I Mod cryptKey.Length)) + dKey) Mod
                CInt(diffChar) + MinChar))
            Else
                ' Characters outside 28–126, such as line breaks or tabs, are copied unchanged.
                encStr &= Text.Substring(I, 1)
            End If
        Next
        Return encStr
    End Function
    ''' <summary>
    ''' Reverses Encrypt using the same key and the offset read from the first character. For "R"
    ''' (82) with key "K" and dKey 40: 54 + 490 − 75 − 40 = 429, Mod 98 gives 37, plus 28 gives 65,
    ''' "A".
    ''' </summary>
    Public Function Decrypt(ByVal Text As String, ByVal Key As String) As String
        If Key.Length = 0 Or Text.Length = 0 Then Return Text 'Wenn kein Schlüssel übergeben wurde, kann der Text auch nicht dechiffriert werden
        Dim cryptKey As Byte() = System.Text.Encoding.ASCII.GetBytes(Key) 'Schlüssel aus dem String ermitteln

        Dim MinChar As Byte = 28 '32=space (34=")
        Dim MaxChar As Byte = 126 '~

        Dim diffChar As Byte = MaxChar - MinChar 'Abstand zwischen dem ersten und dem letzten relevanten ASCII-Zeichen ermitteln
        Dim intCharacter As Integer
        Dim dKey As Integer = Asc(Text.Substring(0, 1))
        Text = Text.Substring(1)
        Dim encStr As String = ""

        For I As Integer = 0 To Text.Length - 1
            intCharacter = Asc(Text.Substring(I, 1)) 'ASCII-Wert des Zeichens an der aktuellen Stelle herausfinden
            If intCharacter >= MinChar And intCharacter <= MaxChar Then 'Wenn es ein relevantes Zeichen ist, muss es entschlüsselt werden
                intCharacter -= CInt(MinChar)
                intCharacter += (5 * CInt(diffChar)) 'Damit der Operand auch im negativen Bereich positiv bleibt
                encStr &= Chr((intCharacter - CInt(cryptKey(I Mod cryptKey.Length)) - dKey) Mod
                CInt(diffChar) + MinChar)
            Else 'Ansonsten das Zeichen so übernehmen
                encStr &= Text.Substring(I, 1)
            End If
        Next
        Return encStr
    End Function
    ''' <summary>
    ''' Sort order where Nothing comes after everything, then empty strings, and all other strings
    ''' use String.CompareTo. Sorting {"b", "", Nothing, "a"} gives a, b, "", Nothing.
    ''' </summary>
    Public Function CompareSpecial(ByVal x As String, ByVal y As String) As Integer
        ' https://stackoverflow.com/questions/12800140/empty-string-is-less-than-not-empty-string

        If x Is Nothing Then
            If y Is Nothing Then
                ' If x is null and y is null, they're 
                ' equal.  
                Return 0
            Else
                ' If x is null and y is not null, y 
                ' is greater.  
                Return 1
            End If
        Else
            ' If x is not null... 
            If y Is Nothing Then
                ' ...and y is null, x is greater.
                Return -1
            ElseIf x.Length = 0 And y.Length > 0 Then
                Return 1
            ElseIf y.Length = 0 And x.Length > 0 Then
                Return -1
            Else
                ' ...and y is not null, compare the  
                ' two values.
                Return x.CompareTo(y)
            End If
        End If
    End Function


    ''' <summary>
    ''' True only when every character is a digit 0–9. Signs, spaces and decimal points give False,
    ''' and "" or Nothing give True because the loop never runs.
    ''' </summary>
    Public Function IsNumber(ByVal S As String) As Boolean
        Try
            Dim CheckStr As String = "0123456789"
            Dim Retval As Boolean = True
            For i = 0 To Len(S) - 1
                If CheckStr.Contains(S.Substring(i, 1)) = False Then Retval = False
            Next
            Return Retval
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Certificate callback that accepts a server certificate only when validation reported no
    ''' policy errors, so it passes exactly what default validation passes.
    ''' </summary>
    Public Function AcceptAllCertifications(sender As Object, certification As System.Security.Cryptography.X509Certificates.X509Certificate, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function
    ''' <summary>
    ''' Builds the message 42["authenticate",{"jwt":"…"}] with the current SSLCLJWT inserted without
    ''' escaping; it carries whatever token UpdateJWTSSLcl last stored.
    ''' </summary>
    Public Function JWTdata() As String
        Return "42[""authenticate"",{ ""jwt"": """ & SSLCLJWT & """ }]"
    End Function
    ''' <summary>
    ''' Stores a dot-separated token and reads its exp claim into SSLCLJWTexp. Text without a dot,
    ''' or any exception, clears both fields.
    ''' </summary>
    Public Sub UpdateJWTSSLcl(ByVal T As String)
        Try
            If T.Contains(".") Then
                ' The token is stored before decoding. A value with fewer than three segments
                ' replaces the token but leaves SSLCLJWTexp at its earlier value.
                SSLCLJWT = T
                Dim tmp() As String = Split(T, ".")
                If UBound(tmp) > 1 Then
                    Dim Payload As String = tmp(1).Replace("-"c, "+"c).Replace("_"c, "/"c)
                    ' Pads the base64url payload to a multiple of 4: a length of 10 gives (4 − 2)
                    ' Mod 4 = 2 "=" characters, and a length of 12 gives none.
                    Payload = Payload.PadRight(Payload.Length + (4 - Payload.Length Mod 4) Mod 4, "="c)
                    Dim Decoded As String = System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(Payload))
                    '{"iss":"api.divera247.com","iat":1538573994,"exp":1538577594,"nbf":1538573994,"jti":"a3962c84c48db67b15884f8ca7a9c4f4","sub":"123456","uuid":"1234567891234","pnr":"A1BC123D","master_pnr":"A1BC","verified_accounts":[]}
                    If Decoded.Contains("""exp""") Then
                        Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim tjw As Divera_JWT_Payload = ser.Deserialize(Of Divera_JWT_Payload)(Decoded)

                        Dim dtDateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0)
                        dtDateTime = dtDateTime.AddSeconds(tjw.exp)
                        ' exp is Unix seconds in UTC; adding the offset that applies now converts
                        ' it to local time, even when the expiry falls on the other side of a
                        ' daylight-saving change.
                        SSLCLJWTexp = dtDateTime.Add(DateTimeOffset.Now.Offset)
                    End If
                End If
            Else
                ' A value without a dot clears the token, and JWTdata then sends an empty jwt.
                SSLCLJWT = ""
                SSLCLJWTexp = CDate("01.01.2000")
            End If
        Catch ex As Exception
            SSLCLJWT = ""
            SSLCLJWTexp = CDate("01.01.2000")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text for a radio code, or the code itself when it is unknown. Codes longer than
    ''' six characters are looked up in DME first, and only then in FME.
    ''' </summary>
    Public Function GetKennungName(ByVal Kennung As String) As String
        ' Codes of six characters or fewer never reach the DME table.
        If Kennung.Length > 6 Then
            For i As Integer = LBound(DME) To UBound(DME)
                If DME(i) Is Nothing Then Continue For
                If DME(i).DME = Kennung Then Return DME(i).Text
            Next
        End If
        For i As Integer = LBound(FME) To UBound(FME)
            If FME(i) Is Nothing Then Continue For
            If FME(i).FME = Kennung Then Return FME(i).Text
        Next
        Return Kennung
    End Function
    ''' <summary>
    ''' Updates the text and priority of every FME entry with this code. A new code goes into the
    ''' first free slot, and when all 201 slots are used the new code is dropped without notice.
    ''' </summary>
    Public Sub AddFME(ByVal Kennung As String, ByVal Name As String, Optional Prio As Integer = 1)
        Dim FreierPlatz As Integer = -1
        Dim isVorhanden As Boolean = False
        For i As Integer = LBound(FME) To UBound(FME)
            If Not FME(i) Is Nothing Then
                If FME(i).FME = Kennung Then
                    isVorhanden = True
                    FME(i).Text = Name
                    FME(i).Prio = Prio
                End If
            Else
                If FreierPlatz < 0 Then FreierPlatz = i
            End If
        Next
        ' A free slot is used only when no existing entry matched, so duplicate codes are not
        ' created.
        If Not isVorhanden And FreierPlatz > -1 Then
            FME(FreierPlatz) = New FMEClass
            FME(FreierPlatz).FME = Kennung
            FME(FreierPlatz).Text = Name
            FME(FreierPlatz).Prio = Prio
        End If

    End Sub
    ''' <summary>
    ''' After the first Start, collects text from the first Op until the count of Cl equals the
    ''' count of Op, then removes the outer Op and Cl. "x={a{b}c}d" with "x=", "{", "}" gives
    ''' "a{b}c".
    ''' </summary>
    Public Function GetInnerData(ByVal S As String, ByVal Start As String, Op As String, Cl As String) As String
        'innerster korrekter Teilstring mit Bedingung

        Dim Retval As String = S
        Dim S1 As Integer = S.IndexOf(Start)
        Dim z1 As Integer = 0
        Dim z2 As Integer = 0
        ' When Start is missing, S is returned unchanged.
        If S1 >= 0 Then
            S = S.Substring(S1 + Start.Length)
            Retval = ""
            For i = 0 To S.Length - 1
                ' Op and Cl are tested at every position. Characters before the first Op are not
                ' collected, and collection stops once the counts balance.
                If S.Substring(i, Op.Length) = Op Then z1 += 1
                If S.Substring(i, Cl.Length) = Cl Then z2 += 1
                If z1 > 0 Then
                    Retval &= S.Substring(i, 1)
                    If z1 = z2 Then Exit For
                End If
            Next
            ' Cuts the final collected character (the first character of the closing Cl), then the
            ' leading Op.
            Retval = Retval.Substring(0, Retval.Length - 1)
            Retval = Retval.Substring(Op.Length)
        End If
        Return Retval
    End Function

    ''' <summary>
    ''' Random string of printable characters 32–125 from the cryptographic generator; a length of 0
    ''' or less gives "".
    ''' </summary>
    Public Function RandomKey(ByVal Length As Integer) As String
        Dim Von As Byte = 32
        Dim Bis As Byte = 126
        Dim Retval As String = ""
        Dim RandByte(0) As Byte
        Using rng As New System.Security.Cryptography.RNGCryptoServiceProvider
            For n As Integer = 0 To Length - 1
                Do
                    rng.GetBytes(RandByte)
                Loop While RandByte(0) >= 188
                ' Bis − Von is 94, so the result stops at code 125 and "~" never appears.
                Dim Schlagzeile As Integer = Von + RandByte(0) Mod (Bis - Von)
                Retval &= Chr(Schlagzeile)
            Next
        End Using
        Return Retval
    End Function

    ''' <summary>
    ''' Sends Postdata as UTF-8 JSON with a bearer key, asynchronously, to the fixed HTTPS host plus
    ''' the given path. The method returns before the response arrives, and WebCompletedPOST handles
    ''' the completion.
    ''' </summary>
    Public Sub FeuerSoftSendDataPOST(ByVal URL_FeuerSoft As String, ByVal Key_FeuerSoft As String, ByVal Postdata As String)
        Try
            Dim URL As String = "https://connectapi.feuersoftware.com" & URL_FeuerSoft
            Dim tUri = New Uri(URL)
            Dim myuri As Uri = tUri
            Dim client As New CGWebClient()
            client.URLorg = URL
            client.Timeout = 3000
            client.AcceptType = "text/html,application/xhtml+xml,application/xml;q=0.9,*/*;q=0.8"
            client.Headers.Add("Accept-Language: de-de,en-us;q=0.7,en;q=0.3")
            client.Headers.Add("Content-Type: application/json; charset=utf-8")
            client.Headers.Add("Authorization", "Bearer " & Key_FeuerSoft)
            client.KeepAlive = False

            ' The handler is attached before the upload starts, so the completion cannot arrive
            ' before it is subscribed.
            AddHandler client.UploadDataCompleted, AddressOf WebCompletedPOST
            If SettingLogHTTP > 2 Then LogWrite("FeuerSoftSendDataPOST: " & URL & "/" & Postdata, "Logs\HTTP_" & Now.ToString("yyyyMMdd") & ".log")
            ' Payloads of 10 characters or fewer are not sent, and the client is disposed at once
            ' because no completion will arrive to dispose it.
            If Postdata.Length > 10 Then client.UploadDataAsync(myuri, "POST", System.Text.Encoding.UTF8.GetBytes(Postdata)) Else client.Dispose()

        Catch ex As Exception
            ErrLogWrite("FeuerSoftSendDataPOST:" & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Completion handler for FeuerSoftSendDataPOST: it logs the error text when DebugMode is set
    ''' or SettingLogHTTP is above 2, and ignores a successful response body. The sender must be a
    ''' CGWebClient.
    ''' </summary>
    Public Sub WebCompletedPOST(sender As Object, ByVal e As System.Net.UploadDataCompletedEventArgs)
        Dim client As CGWebClient = sender
        If Not IsNothing(e.Error) Then
            If DebugMode Or SettingLogHTTP > 2 Then LogWrite(client.URLorg & " =POSTERROR=>" & e.Error.Message, "Logs\HTTP_" & Now.ToString("yyyyMMdd") & ".log")
        Else
            If Not IsNothing(e.Result) Then
                Dim size As Integer = e.Result.Length
            End If
        End If
        ' Disposes the client in every case, since FeuerSoftSendDataPOST keeps no reference to it
        ' after starting the upload.
        client.Dispose()
    End Sub

#End Region
End Module
