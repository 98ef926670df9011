Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports EVA_Server.ModGlobals
Imports System.Drawing.Printing
Imports System.Net.Mail
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Imports System.Xml.Serialization
Imports Microsoft.Win32
Imports System.Security.Cryptography
Partial Public Class Form1
    Inherits Form


#Region "Variables"

#End Region

#Region "EID in Ref Umsetzung"
    ''' <summary>
    ''' Returns the EID stored under Ref, or an empty string when Ref has no entry or the lookup
    ''' throws; the exception is logged with the Ref.
    ''' </summary>
    Private Function EIDRefGet(ByVal Ref As String) As String
        Try
            ' The key is checked before Item is read, so a missing Ref falls through to the
            ' empty-string return instead of raising an error.
            If EIDRefColl.Contains(Ref) Then
                Return CType(EIDRefColl.Item(Ref), eMonitorRefClass).EID
            End If
        Catch ex As Exception
            ErrLogWrite("EIDRefGet: R=" & Ref & " EX=" & ex.ToString)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Stores Ref → EID together with the server ID. An existing entry for the same Ref is replaced
    ''' only when SrvID equals EigeneID. For example, with Ref "A" already present, a call with
    ''' SrvID = EigeneID removes and re-adds it, while a call from any other SrvID returns and keeps
    ''' the first entry.
    ''' </summary>
    Private Sub EIDRefSet(ByVal Ref As String, ByVal EID As String, ByVal SrvID As String)
        Try
            Dim neueEintrag As New eMonitorRefClass
            neueEintrag.Ref = Ref
            neueEintrag.EID = EID
            neueEintrag.SrvID = SrvID
            If EIDRefColl.Contains(Ref) Then
                ' neueEintrag.SrvID is simply the SrvID argument. The old entry has to be removed
                ' first because the key must be free before Add stores the new one.
                If neueEintrag.SrvID = EigeneID Then
                    EIDRefColl.Remove(Ref)
                Else
                    Exit Sub
                End If
            End If
            EIDRefColl.Add(neueEintrag, Ref)
        Catch ex As Exception
            ErrLogWrite("EIDRefSet: R=" & Ref & " EID=" & EID & " EX=" & ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Entries are keyed by COBRAID and Receiver joined with "-". For example, COBRAID "123" with
    ''' Receiver "R5" uses the key "123-R5". The method returns an empty string when there is no
    ''' entry or on error.
    ''' </summary>
    Private Function EIDCOBRAIDGet(ByVal COBRAID As String, ByVal Receiver As String) As String
        Try
            If EIDCOBRAColl.Contains(COBRAID & "-" & Receiver) Then
                Return CType(EIDCOBRAColl.Item(COBRAID & "-" & Receiver), COBRARefClass).EID
            End If
        Catch ex As Exception
            ErrLogWrite("EIDCOBRAIDGet: R=" & COBRAID & "-" & Receiver & " EX=" & ex.ToString)
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' Unlike EIDRefSet, the first EID stored for a COBRAID/Receiver pair is kept whatever SrvID
    ''' the later caller passes. SrvID is only recorded, never compared.
    ''' </summary>
    Private Sub EIDCOBRAIDSet(ByVal COBRAID As String, ByVal Receiver As String, ByVal EID As String, ByVal SrvID As String)
        Try

            If EIDCOBRAColl.Contains(COBRAID & "-" & Receiver) Then
                ' wir ueberschreiben nichts
                Exit Sub
            End If
            Dim neueEintrag As New COBRARefClass
            neueEintrag.COBRAID = COBRAID
            neueEintrag.EID = EID
            neueEintrag.receiver = Receiver
            neueEintrag.SrvID = SrvID
            EIDCOBRAColl.Add(neueEintrag, COBRAID & "-" & Receiver)
        Catch ex As Exception
            ErrLogWrite("EIDCOBRAIDSet: R=" & COBRAID & "-" & Receiver & " EID=" & EID & " EX=" & ex.ToString)
        End Try
    End Sub

#End Region

#Region "Thread EMonitor Download"
    ''' <summary>
    ''' Writes one incident to EinsatzExportFile as a small tagged text. The head is the part of E
    ''' between "&lt;!&gt;" and "&lt;Fremdkoordinate". It is followed by the Adresse, Massnahmen and
    ''' Alarmierungen sections, each taken from E with XtractFirstLeer using its start and end
    ''' markers and then passed through HTMLtoText.
    ''' </summary>
    Public Sub eMonitorEinsatzExportToFile(ByVal E As String)
        Try
            ' Append is False, so each call truncates the file and it only ever holds the most
            ' recent incident.
            Dim writer As New System.IO.StreamWriter(EinsatzExportFile, False, System.Text.Encoding.Default)
            writer.WriteLine("<Einsatz>")
            writer.WriteLine(HTMLtoText(XtractFirstLeer(E, "<!>", "<Fremdkoordinate")))
            writer.Write("<Adresse>")
            writer.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Adresse>", "</Adresse>")))
            writer.WriteLine("</Adresse>")
            writer.Write("<Massnahmen>")
            writer.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Massnahmen>", "</Massnahmen>")))
            writer.WriteLine("</Massnahmen>")
            writer.Write("<Alarmierungen>")
            writer.WriteLine(HTMLtoText(XtractFirstLeer(E, "<Alarmierungen>", "</Alarmierungen>")))
            writer.WriteLine("</Alarmierungen>")
            writer.WriteLine("</Einsatz>")
            writer.Close()
            writer.Dispose()
        Catch ex As Exception
            ErrLogWrite("eMonitorEinsatzExportToFile: " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' A click only has an effect while Ctrl is held. It flips DebugMode, which GetURLAsync reads
    ''' to decide whether to log requested URLs, and the message box confirms the new state.
    ''' </summary>
    Private Sub lblConnectionCount_MouseClick(sender As Object, e As MouseEventArgs) Handles lblConnectionCount.MouseClick
        If My.Computer.Keyboard.CtrlKeyDown Then
            DebugMode = Not DebugMode
            If DebugMode Then
                MessageBox.Show("Debugging/Logging eingeschaltet", "Server", MessageBoxButtons.OK)
            End If
            If Not DebugMode Then
                MessageBox.Show("Debugging/Logging ausgeschaltet", "Server", MessageBoxButtons.OK)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a non-blocking fetch of eMonitorURL; wbCompletedEMonitorXML handles the result. The
    ''' cookies in CookieJar are sent with the request, and the handler writes the container's
    ''' cookies back, so a session carries over from one poll to the next.
    ''' </summary>
    Public Sub GetEMonitorXMLAsync()
        Try


            Dim cg = New CGWebClient With {.Tile = "eMonitor",
                                    .Filename = "",
                                    .URLorg = eMonitorURL, .OvlNum = 0, .RetryCnt = 0}
            cg.CookieContainer.Add(CookieJar)
            AddHandler cg.DownloadDataCompleted, AddressOf wbCompletedEMonitorXML
            cg.Timeout = 9000
            cg.Proxy = HTTPProxy
            cg.Encoding = Encoding.UTF8
            cg.DownloadDataAsync(New Uri(eMonitorURL))
        Catch ex As Exception
            ErrLogWrite("GetEMonitorXMLAsync: " & ex.ToString)
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (GET)")
        End Try
        ' Runs after both the success and the error path, letting the UI process pending messages
        ' such as the status label update.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Handles the eMonitor response on the client that raised the event. It saves the cookies,
    ''' retries once on a 404, and otherwise hands the decoded body to ProcXMLeMonitor depending on
    ''' the maintenance flag. Every error path ends with a status text, not a result.
    ''' </summary>
    Private Sub wbCompletedEMonitorXML(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
        Dim cg As CGWebClient = CType(sender, CGWebClient)
        Dim Num As Integer = 1

        ' Cookies are stored before the error check, so cookies set by a failed response are kept
        ' for the next poll as well.
        CookieJar = cg.CookieContainer.GetCookies(New Uri(cg.URLorg))

        If Not e.Cancelled Then
            If e.Error IsNot Nothing Then
                ' Only a 404 is retried, and only once. The first 404 raises RetryCnt from 0 to 1
                ' and reissues the request. A second 404 arrives with RetryCnt 1 and just sets the
                ' error status.
                If e.Error.Message.Contains("(404)") Then
                    If cg.RetryCnt = 0 Then
                        cg.RetryCnt += 1
                        cg.DownloadDataAsync(New Uri(eMonitorURL))
                    End If
                Else
                    ErrLogWrite("WbEmonitorComplXML-Err: " & e.Error.ToString & "/" & e.Error.Message)
                End If
                StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (C)")
            Else

                Dim ResultString As String
                Try
                    ResultString = Encoding.UTF8.GetString(e.Result)
                    ' Both the normal and the maintenance response are processed; maintenance
                    ' additionally shows a status. A body that contains neither Wartung marker nor
                    ' "Interner Fehler" is dropped without any status change.
                    If ResultString.Contains("<Wartung>false</Wartung>") Then
                        ProcXMLeMonitor(ResultString, Num)
                    ElseIf ResultString.Contains("<Wartung>true</Wartung>") Then
                        StatuseMonitor(Now.ToString("HH:mm:ss") & " - System in Wartung")
                        ProcXMLeMonitor(ResultString, Num)
                    ElseIf ResultString.Contains("Interner Fehler") Then
                        StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Interner Fehler")
                    End If
                Catch ex As Exception
                    ' A failure while decoding or processing is reported only through the status
                    ' label and is not logged.
                    StatuseMonitor(Now.ToString("HH:mm:ss") & " - LEIS Fehler (C2)")
                End Try
            End If
        End If
        cg.Dispose()
    End Sub

#End Region

#Region "Thread NBXZiel Download"
    ''' <summary>
    ''' The request URL is NBXURL(Num) followed by gps and msg query parameters escaped with FixURL.
    ''' Num travels on the client as OvlNum.
    ''' </summary>
    Public Sub GetNBXzielAsync(ByVal Num As Integer, ByVal GPS As String, ByVal MSG As String)
        Dim URL As String = NBXURL(Num) & "&gps=" & FixURL(GPS) & "&msg=" & FixURL(MSG)
        Try
            Dim cg = New CGWebClient With {.Tile = "NBXziel",
                                    .Filename = "",
                                    .URLorg = URL, .OvlNum = Num, .RetryCnt = 0}
            AddHandler cg.DownloadDataCompleted, AddressOf wbCompletedNBXzielXML
            cg.Timeout = 7500
            cg.Proxy = HTTPProxy
            cg.Encoding = Encoding.Default
            cg.DownloadDataAsync(New Uri(URL))
        Catch ex As Exception
            ErrLogWrite("GetNBXzielAsync: " & ex.ToString & " (" & URL & ")")
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the eMonitor handler, any download error is logged and retried once against the
    ''' stored URLorg, not just a 404. On success the body is decoded with Encoding.Default, and
    ''' only a decoding failure is logged.
    ''' </summary>
    Private Sub wbCompletedNBXzielXML(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs)
        Dim cg As CGWebClient = CType(sender, CGWebClient)
        If Not e.Cancelled Then
            If e.Error IsNot Nothing Then
                ErrLogWrite("wbNBXzielXML-Err: " & e.Error.ToString)
                If cg.RetryCnt = 0 Then
                    cg.RetryCnt += 1
                    cg.DownloadDataAsync(New Uri(cg.URLorg))
                End If
            Else
                Dim ResultString As String
                Try
                    ResultString = Encoding.Default.GetString(e.Result)
                Catch ex As Exception
                    ErrLogWrite("wbCompletedNBXzielXML:" & ex.ToString)
                End Try
            End If
        End If
        cg.Dispose()
    End Sub
#End Region

    ''' <summary>
    ''' A click starts a manual eMonitor poll, but only when a URL is configured.
    ''' </summary>
    Private Sub lblEMonitorStatus_Click(sender As Object, e As EventArgs) Handles lblEMonitorStatus.Click
        If eMonitorURL <> "" Then
            StatuseMonitor("Abfrage läuft...")
            GetEMonitorXMLAsync()
        End If
    End Sub

    ''' <summary>
    ''' Download callbacks can arrive off the UI thread. In that case the method re-invokes itself
    ''' synchronously on the form's thread, where InvokeRequired is false and the label is set.
    ''' StatusMaster and StatusUpstrAAF follow the same pattern.
    ''' </summary>
    Public Sub StatuseMonitor(ByVal T As String)
        If (Me.InvokeRequired) Then
            Dim objD As New StatuseMonitorDelegate(AddressOf StatuseMonitor)
            Me.Invoke(objD, New Object() {T})
        Else
            lblEMonitorStatus.Text = T
        End If
    End Sub

    Public Sub StatusMaster(ByVal T As String)
        If (Me.InvokeRequired) Then
            Dim objD As New StatusMasterDelegate(AddressOf StatusMaster)
            Me.Invoke(objD, New Object() {T})
        Else
            lblMasterStatus.Text = T
        End If
    End Sub

    Public Sub StatusUpstrAAF(ByVal T As String)
        If (Me.InvokeRequired) Then
            Dim objD As New StatusUpstrAAFDelegate(AddressOf StatusUpstrAAF)
            Me.Invoke(objD, New Object() {T})
        Else
            lblStatusUpstreamAAF.Text = T
        End If
    End Sub

    ''' <summary>
    ''' Accepts a new license key only if it passes every check. It must have at least 5 characters
    ''' after trimming, ProgramID must be 5 or 6, at least 14 days must remain before expiry, and it
    ''' must differ from the current key. The key is then stored in memory and in the config file's
    ''' "Lizenz=" line.
    ''' </summary>
    Private Sub UpdateLicense(ByVal LicStr As String)
        Dim OverwrittenFlg As Boolean = False
        Dim WriteLineFlg As Boolean = True

        LicStr = LicStr.Trim
        If LicStr.Length < 5 Then Exit Sub
        Dim NeueLizenz As New LicenseClass
        NeueLizenz.LizenzKey = LicStr
        ' The error label is hidden as soon as the key is long enough, before any validity check
        ' runs.
        lblFehler.Visible = False
        If NeueLizenz.ProgramID < 5 Or NeueLizenz.ProgramID > 6 Then
            Return
        End If
        ' For example, an expiry 10 days ahead gives TotalDays 10, which is below 14 and is
        ' rejected. An already expired key gives a negative value and is rejected too.
        If NeueLizenz.Expiration.Subtract(Now).TotalDays < 14 Then
            Return
        End If
        ' An identical key stops here, so re-entering the current key does not rewrite the config
        ' file.
        If LizenzKey = LicStr Then Exit Sub
        LizenzKey = LicStr
        Lic.LizenzKey = LicStr
        ' Demo mode is left and the title is set to "AppName major.minor.build [licensee]" only
        ' when Lic reports the key as not expired.
        If Not Lic.Expired Then
            DemoMode = 0
            Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " [" & Lic.Name & "]"
        End If

        Try
            Dim reader = New System.IO.StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            Dim S1 As String = reader.ReadToEnd()
            reader.Close()
            ' The file is split on CRLF only. UBound > 5 requires at least seven parts; for
            ' example, six lines followed by a final CRLF give UBound 6. Shorter files are left
            ' unchanged, so the key is then not persisted.
            Dim sa1() As String = Split(S1, vbCrLf)
            If UBound(sa1) > 5 Then
                Dim writer = New System.IO.StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For i As Integer = LBound(sa1) To UBound(sa1)
                    WriteLineFlg = True
                    ' The prefix match ignores case. Every "lizenz=" line is replaced by the new
                    ' key. When no such line exists, the key is appended after all other lines by
                    ' the check below the loop.
                    If sa1(i).ToLower.StartsWith("lizenz=") Then
                        OverwrittenFlg = True
                        WriteLineFlg = False
                        writer.WriteLine("Lizenz=" & LicStr)
                    End If
                    If WriteLineFlg Then writer.WriteLine(sa1(i))
                Next
                If Not OverwrittenFlg Then
                    writer.WriteLine("Lizenz=" & LicStr)
                End If
                writer.Close()
            End If
        Catch ex As Exception
        End Try
    End Sub

    Private Sub UpdateSMTPcfg()
        Dim OverwrittenFlg As Boolean = False
        Dim WriteLineFlg As Boolean = True

        ' Random.Next(3, 12) yields 3 to 11 spaces, which are put in front of the plain text
        ' before encryption. For example, 5 gives "     user". The password gets one extra space
        ' after that padding.
        Dim intValue As Integer = Globalrandom.Next(3, 12)
        Dim Startblind As String = New String(" "c, intValue)
        Dim SMTPUserKrypt As String = Encrypt(Startblind & SMTPUser, SMTPKey)
        Dim SMTPPassKrypt As String = Encrypt(Startblind & " " & SMTPPass, SMTPKey)
        Try


            Dim reader = New System.IO.StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            Dim S1 As String = reader.ReadToEnd()
            reader.Close()
            Dim sa1() As String = Split(S1, vbCrLf)
            If UBound(sa1) > 5 Then
                Dim writer = New System.IO.StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For i As Integer = LBound(sa1) To UBound(sa1)
                    WriteLineFlg = True
                    ' The "=" in each prefix keeps "smtpuser=" from matching "SMTPUserKrypt=" and
                    ' "smtppass=" from matching "SMTPPassKrypt=". The first "SMTPUser=" line is
                    ' therefore replaced by the four-line block: empty plain fields and fresh
                    ' encrypted ones.
                    If sa1(i).ToLower.StartsWith("smtpuser=") Then
                        OverwrittenFlg = True
                        WriteLineFlg = False
                        writer.WriteLine("SMTPUser=")
                        writer.WriteLine("SMTPUserKrypt=" & SMTPUserKrypt)
                        writer.WriteLine("SMTPPass=")
                        writer.WriteLine("SMTPPassKrypt=" & SMTPPassKrypt)
                    End If
                    ' Old encrypted lines and any "SMTPPass=" line are dropped, because the block
                    ' written for "SMTPUser=" already holds their new values.
                    If sa1(i).ToLower.StartsWith("smtpuserkrypt=") Then
                        WriteLineFlg = False
                    End If
                    If sa1(i).ToLower.StartsWith("smtppasskrypt=") Then
                        WriteLineFlg = False
                    End If
                    If sa1(i).ToLower.StartsWith("smtppass=") Then
                        WriteLineFlg = False
                    End If
                    If WriteLineFlg Then writer.WriteLine(sa1(i))
                Next
                ' When the file has no "SMTPUser=" line, the block is appended at the end. Any old
                ' SMTP password lines have already been skipped in the loop.
                If Not OverwrittenFlg Then
                    writer.WriteLine("SMTPUser=")
                    writer.WriteLine("SMTPUserKrypt=" & SMTPUserKrypt)
                    writer.WriteLine("SMTPPass=")
                    writer.WriteLine("SMTPPassKrypt=" & SMTPPassKrypt)
                End If
                writer.Close()
            End If
        Catch ex As Exception
            ErrLogWrite("Fehler UpdateSMTPcfg " & ex.ToString)
        End Try
    End Sub


    Private Sub UpdateDiveracfg()
        Dim OverwrittenFlg As Boolean = False
        Dim WriteLineFlg As Boolean = True

        ' Uses the same random 3 to 11 space padding as UpdateSMTPcfg before the Divera alarm key
        ' is encrypted with DIVERAKey.
        Dim intValue As Integer = Globalrandom.Next(3, 12)
        Dim Startblind As String = New String(" "c, intValue)
        Dim DIVERAAlarmkeyKrypt As String = Encrypt(Startblind & DiveraAlarmKey, DIVERAKey)
        Try


            Dim reader = New System.IO.StreamReader(FileNameConfigFull, System.Text.Encoding.Default)
            Dim S1 As String = reader.ReadToEnd()
            reader.Close()
            Dim sa1() As String = Split(S1, vbCrLf)
            If UBound(sa1) > 5 Then
                Dim writer = New System.IO.StreamWriter(FileNameConfigFull, False, System.Text.Encoding.Default)
                For i As Integer = LBound(sa1) To UBound(sa1)
                    WriteLineFlg = True
                    ' The trailing "=" keeps this prefix from matching "DiveraAlarmKeyKrypt=".
                    ' That line is skipped separately, so exactly one fresh pair is written per
                    ' "DiveraAlarmKey=" line, or appended when none exists.
                    If sa1(i).ToLower.StartsWith("diveraalarmkey=") Then
                        OverwrittenFlg = True
                        WriteLineFlg = False
                        writer.WriteLine("DiveraAlarmKey=")
                        writer.WriteLine("DiveraAlarmKeyKrypt=" & DIVERAAlarmkeyKrypt)
                    End If
                    If sa1(i).ToLower.StartsWith("diveraalarmkeykrypt=") Then
                        WriteLineFlg = False
                    End If

                    If WriteLineFlg Then writer.WriteLine(sa1(i))
                Next
                If Not OverwrittenFlg Then
                    writer.WriteLine("DiveraAlarmKey=")
                    writer.WriteLine("DiveraAlarmKeyKrypt=" & DIVERAAlarmkeyKrypt)
                End If
                writer.Close()
            End If
        Catch ex As Exception
            ErrLogWrite("Fehler UpdateDiveracfg " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Fills the incident values into the two configured URL templates and the two action-file
    ''' templates, then starts the file actions and requests the URLs. URL values are escaped with
    ''' FixURL and file values are quoted as arguments with ArgQ. $SOSI$ is inserted as
    ''' SoSi.ToString without escaping in all four.
    ''' </summary>
    Public Sub AktionenAusfuehren(ByVal lEins As EinsatzClass)
        Try
            Dim lAktionURL1 As String = AktionURL1.Replace("$ORT$", FixURL(lEins.Ort)).
                Replace("$STR$", FixURL(lEins.Strasse)).
                Replace("$HSNR$", FixURL(lEins.Hausnummer)).
                Replace("$STRNR$", FixURL(lEins.StrasseNummer)).
                Replace("$STWID$", FixURL(lEins.StichwortID)).
                Replace("$STWTXT$", FixURL(lEins.StichwortText)).
                Replace("$TEXT$", FixURL(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionURL2 As String = AktionURL2.Replace("$ORT$", FixURL(lEins.Ort)).
                Replace("$STR$", FixURL(lEins.Strasse)).
                Replace("$HSNR$", FixURL(lEins.Hausnummer)).
                Replace("$STRNR$", FixURL(lEins.StrasseNummer)).
                Replace("$STWID$", FixURL(lEins.StichwortID)).
                Replace("$STWTXT$", FixURL(lEins.StichwortText)).
                Replace("$TEXT$", FixURL(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionFile1 As String = AktionFile1.Replace("$ORT$", ArgQ(lEins.Ort)).
                Replace("$STR$", ArgQ(lEins.Strasse)).
                Replace("$HSNR$", ArgQ(lEins.Hausnummer)).
                Replace("$STRNR$", ArgQ(lEins.StrasseNummer)).
                Replace("$STWID$", ArgQ(lEins.StichwortID)).
                Replace("$STWTXT$", ArgQ(lEins.StichwortText)).
                Replace("$TEXT$", ArgQ(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)
            Dim lAktionFile2 As String = AktionFile2.Replace("$ORT$", ArgQ(lEins.Ort)).
                Replace("$STR$", ArgQ(lEins.Strasse)).
                Replace("$HSNR$", ArgQ(lEins.Hausnummer)).
                Replace("$STRNR$", ArgQ(lEins.StrasseNummer)).
                Replace("$STWID$", ArgQ(lEins.StichwortID)).
                Replace("$STWTXT$", ArgQ(lEins.StichwortText)).
                Replace("$TEXT$", ArgQ(lEins.Text)).Replace("$SOSI$", lEins.SoSi.ToString)

            ' The raw template is passed along with the filled command so that AktionDateiStarten
            ' can tell the program name apart from the substituted arguments.
            If lAktionFile1.Trim <> "" Then AktionDateiStarten(AktionFile1, lAktionFile1)
            If lAktionFile2.Trim <> "" Then AktionDateiStarten(AktionFile2, lAktionFile2)
            ' Only templates beginning with "http", case-insensitive and so including https, are
            ' requested; any other non-empty URL template is ignored.
            If lAktionURL1.Trim <> "" Then
                If lAktionURL1.ToLower.StartsWith("http") Then GetURLAsync(lAktionURL1)
            End If
            If lAktionURL2.Trim <> "" Then
                If lAktionURL2.ToLower.StartsWith("http") Then GetURLAsync(lAktionURL2)
            End If

        Catch ex As Exception
            ErrLogWrite("Aktionausführen: " & ex.ToString)
        End Try
    End Sub


    ''' <summary>
    ''' Starts an action file. The program is the template's first word as configured (in quotes
    ''' where it holds blanks, or the whole template where that is a file); the rest, with the
    ''' incident's values filled in, each quoted as one argument, is handed to it as arguments.
    ''' </summary>
    Private Sub AktionDateiStarten(ByVal Vorlage As String, ByVal Befehl As String)
        ' p marks where the program name ends. For a quoted start it is the position after the
        ' closing quote: "\"C:\a b.exe\" $ORT$" gives p = 12. Otherwise it is the first blank:
        ' "run.exe $TEXT$" gives p = 7.
        Dim p As Integer = If(Vorlage.StartsWith(""""), Vorlage.IndexOf("""", 1) + 1, Vorlage.IndexOf(" "))
        ' There is no blank, or the closing quote is missing (IndexOf -1 + 1 = 0), or the whole
        ' template names an existing file. In each case the entire template counts as the program,
        ' so the arguments are whatever substitution appended.
        If p <= 0 Or IO.File.Exists(Vorlage) Then p = Vorlage.Length
        ' If a placeholder sat inside the program name, substitution changed it and the filled
        ' command no longer starts with it. That case is logged instead of started.
        If Befehl.StartsWith(Vorlage.Substring(0, p)) Then
            ' The surrounding quotes are trimmed from the program name for Process.Start. The
            ' remaining filled text is passed trimmed as the argument string.
            System.Diagnostics.Process.Start(Vorlage.Substring(0, p).Trim(""""c), Befehl.Substring(p).Trim)
        Else
            ErrLogWrite("Aktionausführen: Platzhalter im Programmnamen " & Vorlage)
        End If
    End Sub

    ''' <summary>
    ''' Quotes a value as one command-line argument: backslashes before a quote or at the end are
    ''' doubled and quotes escaped.
    ''' </summary>
    Private Function ArgQ(ByVal S As String) As String
        ' Nothing becomes "" through concatenation. For example, a"b becomes "a\"b", x\"y becomes
        ' "x\\\"y", and C:\d\ becomes "C:\d\\", so the closing quote is not escaped.
        Return """" & Regex.Replace(Regex.Replace(S & "", "(\\*)""", "$1$1\"""), "(\\+)$", "$1$1") & """"
    End Function

    ''' <summary>
    ''' Marshals to the UI thread, then rebuilds the incident from row PaketNr(EID) of Paket. Each
    ''' non-empty cell is split by Delimiter; field 3 is a numeric code choosing which EDokuClass
    ''' property receives field 5. Only the keyword text, the text and the address go into the
    ''' Divera alarm URL.
    ''' </summary>
    Public Sub SendeDiveraAlarm(ByVal EID As String, ByVal DiveraKeyAlarm As String)
        If Me.InvokeRequired Then
            Dim d As New SendeDiveraAlarmDelegate(AddressOf SendeDiveraAlarm)
            Me.Invoke(d, New Object() {EID, DiveraKeyAlarm})
        Else
            Try
                Dim PktNr As Integer = PaketNr(EID)
                Dim E As New EDokuClass
                E.EID = EID
                For i As Integer = LBound(Paket, 2) To UBound(Paket, 2)
                    If Paket(PktNr, i) IsNot Nothing AndAlso Paket(PktNr, i) <> "" Then
                        Dim sa() As String = Split(Paket(PktNr, i), Delimiter)
                        ' Val gives 0 for a non-numeric code, so such cells match no branch. A
                        ' cell with fewer than six fields, or a code 16 date that Date.Parse
                        ' rejects, throws. The error is logged and no alarm is sent.
                        If Val(sa(3)) = 10 Then E.EinsatzNr = sa(5)
                        If Val(sa(3)) = 11 Then E.Ort = sa(5)
                        If Val(sa(3)) = 12 Then E.Strasse = sa(5)
                        If Val(sa(3)) = 13 Then E.Hausnummer = sa(5)
                        If Val(sa(3)) = 14 Then E.Text = sa(5)
                        If Val(sa(3)) = 15 Then E.StichwortText = sa(5)
                        If Val(sa(3)) = 16 Then E.ZeitBeginn = Date.Parse(sa(5))
                        ' Code 18 carries north, east and precision. For example, 50123456,
                        ' 8123456 and 10 become ZielN 50.123456, ZielE 8.123456 and ZielPrecision
                        ' 10. Any other part count leaves the target unset.
                        If Val(sa(3)) = 18 And sa(5).Contains(Delimiter2) Then
                            Dim sa2() As String = sa(5).Split(Delimiter2)
                            If UBound(sa2) = 2 Then
                                E.ZielN = Val(sa2(0)) / 1000000
                                E.ZielE = Val(sa2(1)) / 1000000
                                E.ZielPrecision = CInt(Val(sa2(2)))
                            End If
                        End If
                        If Val(sa(3)) = 103 Then
                            If sa(5).Contains(Delimiter2) Then
                                Dim sa3() As String = sa(5).Split(Delimiter2)
                                E.MeldenderName = sa3(0).Trim
                                E.MeldenderTelefon = sa3(1).Trim
                            End If
                        End If
                        If Val(sa(3)) = 27 Then E.Alarmschleifen = sa(5)
                    End If
                Next

                ' The address is "Ort, Strasse Hausnummer", with Trim removing the blank when the
                ' house number is empty. For example, "A", "Hauptstr", "5" becomes
                ' "A%2C%20Hauptstr%205".
                Dim DiveraUrl As String =
                    DiveraAPI & "alarm?accesskey=" & DiveraKeyAlarm &
                    "&type=" & URLfromTextDivera(E.StichwortText) &
                    "&text=" & URLfromTextDivera(E.Text) &
                    "&address=" & URLfromTextDivera(E.Ort & ", " & Trim(E.Strasse &
                                        " " & E.Hausnummer))

                GetURLAsync(DiveraUrl)
            Catch ex As Exception
                ErrLogWrite("SendeDiveraAlarm: " & ex.ToString)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' "%" is escaped first; otherwise the "%20" produced for blanks would become "%2520". Only the
    ''' listed characters are escaped, and all other characters pass through unchanged.
    ''' </summary>
    Public Function URLfromTextDivera(ByVal S As String) As String
        S = Replace(S, "%", "%25")
        S = Replace(S, " ", "%20")
        S = Replace(S, "+", "%2B")
        S = Replace(S, ",", "%2C")
        S = Replace(S, ":", "%3A")
        S = Replace(S, "&", "%26")
        S = Replace(S, "=", "%3D")
        S = Replace(S, "?", "%3F")
        S = Replace(S, Chr(34), "%22")
        ' Strings.Replace returns Nothing for a Nothing or zero-length input, so this check turns
        ' that result back into an empty string.
        If IsNothing(S) Then S = ""
        Return S
    End Function

    ''' <summary>
    ''' Sends a GET with a JSON content type and a Bearer token, decoded as UTF-8. It shares the
    ''' completion handler wbCompletedURL with GetURLAsync.
    ''' </summary>
    Public Sub GetURLAsyncFS(ByVal URL As String, ByVal AuthToken As String)
        Dim cg As New CGWebClient
        Try
            cg.URLorg = URL
            cg.RetryCnt = 0
            AddHandler cg.DownloadStringCompleted, AddressOf wbCompletedURL
            cg.Timeout = 8000
            cg.Headers.Add("Content-Type: application/json; charset=utf-8")
            cg.Headers.Add("Authorization", "Bearer " & AuthToken)
            cg.Encoding = Encoding.UTF8
            ' The test matches "https" anywhere in the URL. SecurityProtocol is process-wide, so
            ' the setting also applies to every later connection in the program.
            If URL.ToLower.Contains("https") Then
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            End If
            cg.DownloadStringAsync(New Uri(URL))
        Catch ex As Exception
            ErrLogWrite("GetURLAsyncFS: " & ex.ToString & "/URL=" & URL)
            cg.Dispose()
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - Fehler!")
        End Try
    End Sub

    ''' <summary>
    ''' Starts a request whose result goes to wbCompletedURL, with TILE carried on the client so the
    ''' handler can tell callers apart.
    ''' </summary>
    Public Sub GetURLAsync(ByVal URL As String, Optional ByVal TILE As String = "")
        Try
            Dim cg = New CGWebClient With {.URLorg = URL, .RetryCnt = 0}
            AddHandler cg.DownloadStringCompleted, AddressOf wbCompletedURL
            cg.Timeout = 8000
            cg.Encoding = Encoding.Default
            cg.Tile = TILE
            If DebugMode Then
                ' The accesskey value is masked before logging. For example,
                ' "alarm?accesskey=abc&type=x" is logged as "alarm?accesskey=***&type=x". If(URL,
                ' "") keeps the regex working when URL is Nothing.
                DebugLogWrite("GET URL:" & Regex.Replace(If(URL, ""), "(accesskey=)[^&]*", "$1***", RegexOptions.IgnoreCase))
            End If
            If URL.ToLower.Contains("https") Then
                ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
            End If
            cg.DownloadStringAsync(New Uri(URL))
        Catch ex As Exception
            ' The error log uses the same masking, so the key does not reach the log when the
            ' request fails to start.
            ErrLogWrite("GetURLAsync: " & ex.ToString & "/URL=" & Regex.Replace(If(URL, ""), "(accesskey=)[^&]*", "$1***", RegexOptions.IgnoreCase))
        End Try
    End Sub
End Class
