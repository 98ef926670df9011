' Reads a line-based KEY=value configuration file into the form's shared fields, lists and
' dictionaries, and restarts a few UI and timer states. LoadConfig first empties the collections
' and the fixed-size URL and bot-ID arrays. It then matches each accepted line's key
' case-insensitively against a long chain of independent If blocks, so a key that appears more
' than once is simply applied again. After the loop it derives eMonitor settings and decrypts the
' encrypted credentials that have no plaintext value. It then applies default polling intervals
' and records the config file's timestamp. Scalar settings are never reset, so a key missing on
' reload keeps whatever value it had before.
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Parses the file named by filename and updates form-level state in place. Each key must start
    ''' the line with no spaces before "=", because the key part is compared untrimmed. Values that
    ''' must keep every "=" character are read with tmp.Substring(key length + 1), not from the
    ''' split array. For example, "KRYPT=" is 6 characters, so Substring(6) returns everything after
    ''' the first "=".
    ''' </summary>
    Public Sub LoadConfig(ByVal filename As String)
        Dim Reader As StreamReader
        Dim tmp As String
        Dim cfgID As Integer = -1
        ' Encrypted values are held in locals until the whole file is read, so a plaintext key
        ' anywhere in the file wins over its KRYPT counterpart, whatever the line order.
        Dim SMTPUserKrypt As String = ""
        Dim SMTPpw As String = ""
        Dim DiveraKeyKrypt As String = ""
        ' These flags record that a plaintext SMTP credential or Divera key was supplied, so the
        ' matching Update…cfg routine runs once after parsing.
        Dim cSMTPw As Boolean = False
        Dim cDiveraKey As Boolean = False
        Try

            ' The reader is opened before anything is cleared. A missing file therefore throws
            ' FileNotFoundException here and leaves the previous users, groups and dictionaries
            ' untouched.
            Reader = New StreamReader(filename, System.Text.Encoding.Default)
            ' Collections are emptied so a reload rebuilds them only from this file; the entries
            ' are appended or added again by the USER, GRUPPE and UIDAAF blocks below.
            UserList.Clear()
            GruppenListe.Clear()
            dictRegEx.Clear()
            dictMailto.Clear()
            dictMailtoInfo.Clear()
            dictDiveraAlarm.Clear()
            WDX3sublist.Clear()

            ' Every NBX and UBX slot is reset to a single space, its last value to "x" and its
            ' timestamp to now. Slots not named by an NBXURLn or UBXURLn key keep these
            ' placeholders.
            For l As Integer = LBound(NBXURL) To UBound(NBXURL)
                NBXURL(l) = " "
                NBXLast(l) = "x"
                NBXLastTS(l) = Now
            Next
            For l As Integer = LBound(UBXURL) To UBound(UBXURL)
                UBXURL(l) = " "
                UBXLast(l) = "x"
                UBXLastTS(l) = Now
            Next
            ' Telegram bot and chat IDs for all slots start empty, so only slots given in the file
            ' are set.
            For l As Integer = LBound(TGRbotID) To UBound(TGRbotID)
                TGRbotID(l) = ""
                TGRchatID(l) = ""
            Next

            Do Until Reader.EndOfStream
                tmp = Reader.ReadLine
                ' Accepts only lines longer than two characters that contain "=" and do not begin
                ' with "#". Blank lines, short lines and comment lines are skipped.
                If tmp.Length > 2 And tmp.Contains("=") And Not tmp.StartsWith("#") Then
                    cfgID += 1
                    Dim sArray() As String = Split(tmp.Replace("\=", "\$#"), "=")
                    ' A line whose only "=" was escaped, such as "abc\=def", splits into one
                    ' element and is ignored.
                    If UBound(sArray) >= 1 Then
                        sArray(1) = sArray(1).Replace("\$#", "=")
                        If sArray(0).ToUpper = "WORKDIR" Then
                            Try
                                WorkDir = sArray(1).Trim
                                ' Ensures WorkDir ends with a backslash so file names can be
                                ' appended directly.
                                If Not WorkDir.EndsWith("\") Then
                                    WorkDir = WorkDir + "\"
                                End If
                                If Not My.Computer.FileSystem.DirectoryExists(WorkDir) Then
                                    My.Computer.FileSystem.CreateDirectory(WorkDir)
                                End If
                                ' Changing the process current directory makes later relative
                                ' paths resolve against WorkDir. Any failure in this block, such
                                ' as an invalid path, is swallowed and parsing continues.
                                My.Computer.FileSystem.CurrentDirectory = WorkDir
                            Catch ex As Exception

                            End Try
                        End If
                        ' UIDAAF entries need a ";" in the value. Otherwise the line is dropped
                        ' without touching dictRegEx.
                        If sArray(0).ToUpper = "UIDAAF" Then
                            If sArray(1).Contains(";") Then
                                Dim tmpAAFUID As New AAFUIDListeClass(sArray(1))
                                If tmpAAFUID.ID <> "" Then
                                    ' Uses DefaultRegEx as it stands at this point in the file, so
                                    ' a DEFAULTREGEX line only applies to UIDAAF lines that come
                                    ' after it (or to the value kept from an earlier load).
                                    If tmpAAFUID.RegX = "" Then
                                        tmpAAFUID.RegX = DefaultRegEx
                                    End If
                                    ' A repeated ID overwrites the earlier pattern, so the last
                                    ' UIDAAF line for an ID wins.
                                    If dictRegEx.ContainsKey(tmpAAFUID.ID) Then
                                        dictRegEx.Item(tmpAAFUID.ID) = tmpAAFUID.RegX
                                    Else
                                        dictRegEx.Add(tmpAAFUID.ID, tmpAAFUID.RegX)
                                    End If
                                End If
                            End If
                        End If
                        If sArray(0).ToUpper = "GRUPPE" Then
                            If sArray(1).Contains(Delimiter) Then
                                ' Every GRUPPE line is appended to GruppenListe, even when its ID
                                ' repeats. The three dictionaries below keep only the first
                                ' non-empty value per ID.
                                Dim tmpGruppe As New EDokuGruppenListeClass(sArray(1))
                                GruppenListe.Add(tmpGruppe)
                                If tmpGruppe.MailTo <> "" Then
                                    If Not dictMailto.ContainsKey(tmpGruppe.ID) Then
                                        dictMailto.Add(tmpGruppe.ID, tmpGruppe.MailTo)
                                    End If
                                End If
                                If tmpGruppe.MailToInfo <> "" Then
                                    If Not dictMailtoInfo.ContainsKey(tmpGruppe.ID) Then
                                        dictMailtoInfo.Add(tmpGruppe.ID, tmpGruppe.MailToInfo)
                                    End If
                                End If
                                If tmpGruppe.DiveraKeyAlarm <> "" Then
                                    If Not dictDiveraAlarm.ContainsKey(tmpGruppe.ID) Then
                                        dictDiveraAlarm.Add(tmpGruppe.ID, tmpGruppe.DiveraKeyAlarm)
                                        ' GetDiveraAlarm is read mid-parse, so the auto-file timer
                                        ' and eMonitor labels are switched on only if
                                        ' GETDIVERAALARM appeared earlier in the file or kept a
                                        ' positive value from a previous load.
                                        If GetDiveraAlarm > 0 Then
                                            TimerAutoFileCheck.Enabled = True
                                            lblEMonitor.Visible = True
                                            lblEMonitorStatus.Visible = True
                                            lblEMonitor.Text = "Divera:"
                                        End If
                                    End If
                                End If
                            End If
                        End If
                        ' Two user formats are accepted: a full Delimiter-separated record, or the
                        ' short "name:secret" form. The short form builds a user with level 2 and
                        ' an empty last field.
                        If sArray(0).ToUpper = "USER" Then
                            If sArray(1).Contains(Delimiter) Then
                                Dim tmpUser As New EDokuUserClass(sArray(1))
                                UserList.Add(tmpUser)
                            Else
                                Try
                                    ' Values with neither Delimiter nor ":" add no user.
                                    ' Exceptions from the short-form constructor are swallowed so
                                    ' one bad line does not stop the load.
                                    If sArray(1).Contains(":") Then
                                        Dim tmpArray() As String = Split(sArray(1), ":")
                                        Dim tmpUser As New EDokuUserClass(tmpArray(0), tmpArray(1), 2, "")
                                        UserList.Add(tmpUser)
                                    End If
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                        If sArray(0).ToUpper = "LOGHTTP" Then
                            ' Val parses only the leading number and returns 0 for text, so
                            ' "8080x" gives 8080 and "abc" gives 0. The same applies to every
                            ' Val-based setting below.
                            SettingLogHTTP = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "KRYPTLOG" Then
                            ' Reads the raw remainder after "KRYPTLOG=", so keys containing "=" or
                            ' "\=" are kept exactly as written rather than split or unescaped.
                            LogKey = tmp.Substring(9).Trim
                        End If
                        If sArray(0).ToUpper = "LOGENCRYPT" Then
                            ' Any value above zero enables log encryption; 0, negatives or text
                            ' disable it.
                            If Val(sArray(1)) > 0 Then
                                LogEncrypt = True
                            Else
                                LogEncrypt = False
                            End If
                        End If
                        If sArray(0).ToUpper = "KRYPT" Then
                            edServerKey = tmp.Substring(6).Trim
                        End If
                        If sArray(0).ToUpper = "KRYPTSTATUS" Then
                            AAFServerKey = tmp.Substring(12).Trim
                        End If
                        If sArray(0).ToUpper = "SERVERPORT" Then
                            LocalPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "EIGENEID" Then
                            EigeneID = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "MAXALTER" Then
                            MaxAlterPaket = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "STATUSMAXALTER" Then
                            StatusMaxAlter = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "POSMAXALTER" Then
                            PosMaxAlter = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "ACCESSLOG" Then
                            AccessLogLevel = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "AAFANALLE" Then
                            AAFanALLE = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "FMSSERVERPORT" Then
                            ServerPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "FMSSERVERADR" Then
                            ServerAdr = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "AAFLOCALPORT" Then
                            AAFLocalPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "HTTPSERVERPORT" Then
                            HTTPServerPort = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "HTTPSERVERPW" Then
                            HTTPServerPW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "SSLSERVERPORT" Then
                            SSLServerPort = Val(sArray(1).Trim)
                            ' Ports outside 1 to 65534 become 0. For example, "70000" or "0" both
                            ' give 0.
                            If SSLServerPort < 1 Or SSLServerPort > 65534 Then
                                SSLServerPort = 0
                            End If
                        End If
                        If sArray(0).ToUpper = "SSLSERVERCERTFILE" Then
                            SSLServerCertFile = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "SSLSERVERCERTPW" Then
                            SSLServerCertPW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "SMTPSERVER" Then
                            SMTPServer = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "SMTPPORT" Then
                            SMTPPort = Val(sArray(1).Trim)
                            ' Unlike the SSL port, an out-of-range SMTP port falls back to 25
                            ' rather than 0.
                            If SMTPPort < 1 Or SMTPPort > 65534 Then
                                SMTPPort = 25
                            End If
                        End If
                        If sArray(0).ToUpper = "SMTPFROM" Then
                            SMTPFrom = sArray(1).Trim
                        End If
                        ' A non-empty plaintext SMTP user or password sets cSMTPw, which triggers
                        ' UpdateSMTPcfg after the loop.
                        If sArray(0).ToUpper = "SMTPUSER" Then
                            SMTPUser = tmp.Substring(9).Trim
                            If SMTPUser.Length > 0 Then
                                cSMTPw = True
                            End If
                        End If
                        If sArray(0).ToUpper = "SMTPPASS" Then
                            SMTPPass = tmp.Substring(9).Trim
                            If SMTPPass.Length > 0 Then
                                cSMTPw = True
                            End If
                        End If
                        ' Encrypted SMTP values go into locals and are decrypted only after the
                        ' loop, and only when the plaintext value is empty.
                        If sArray(0).ToUpper = "SMTPUSERKRYPT" Then
                            SMTPUserKrypt = tmp.Substring(14).Trim
                        End If
                        If sArray(0).ToUpper = "SMTPPASSKRYPT" Then
                            SMTPpw = tmp.Substring(14).Trim
                        End If
                        If sArray(0).ToUpper = "SMTPWAIT" Then
                            MailWaitTime = Val(sArray(1).Trim)
                        End If
                        If sArray(0).ToUpper = "SMTPSSL" Then
                            ' SSL is enabled only for exactly 1; any other number, including 2,
                            ' disables it.
                            If Val(sArray(1).Trim) <> 1 Then
                                SMTPssl = False
                            Else
                                SMTPssl = True
                            End If
                        End If
                        If sArray(0).ToUpper = "MAILBETREFFBERICHT" Then
                            MailBetreffBericht = tmp.Substring(19).Trim
                        End If
                        If sArray(0).ToUpper = "MAILBETREFFINFO" Then
                            MailBetreffInfo = tmp.Substring(16).Trim
                        End If
                        If sArray(0).ToUpper = "CRUPW" Then
                            CruPW = sArray(1)
                        End If
                        If sArray(0).ToUpper = "FMSFILTERLAND" Then
                            FMSFilterLand = sArray(1)
                        End If
                        If sArray(0).ToUpper = "FMSFILTERORG" Then
                            FMSFilterOrg = sArray(1)
                        End If
                        If sArray(0).ToUpper = "SENDEFMS" Then
                            SendeFMS = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "LIZENZ" Then
                            LizenzKey = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "ENDEPW" Then
                            EndPW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "DEFAULTREGEX" Then
                            DefaultRegEx = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "LÖSCHCODE" Then
                            ' Delete codes shorter than three characters are cleared, so "12"
                            ' becomes an empty string.
                            LoeschCode = sArray(1).Trim
                            If LoeschCode.Length < 3 Then
                                LoeschCode = ""
                            End If
                        End If
                        If sArray(0).ToUpper = "SSLCLURL" Then
                            SSLCLURL = tmp.Substring(9).Trim
                        End If
                        If sArray(0).ToUpper = "SSLCLJWTURL" Then
                            SSLCLJWTURL = tmp.Substring(12).Trim
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERADDR" Then
                            TCServerAdr = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERPORT" Then
                            TCServerPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERUSER" Then
                            TCServerUserName = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERKEY" Then
                            TCServerKey = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERPASSWORT" Then
                            TCServerPasswort = tmp.Substring(27).Trim
                        End If
                        If sArray(0).ToUpper = "TETRACONTROLSERVERSSL" Then
                            ' Any non-zero number becomes True, so "2" enables SSL just like "1".
                            ' Text parses to 0 and gives False.
                            TCServerSSL = Convert.ToBoolean(CInt(Val(sArray(1).Trim)))
                        End If
                        If sArray(0).ToUpper = "UPSTREAMAAFSERVERADDR" Then
                            UpstreamAAFServerAddr = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "UPSTREAMAAFSERVERPORT" Then
                            UpstreamAAFServerPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "UPSTREAMAAFSERVERMODE" Then
                            UpstreamAAFServerMode = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "UPSTREAMAAFSERVERKRYPT" Then
                            AAFUpstreamServerKey = tmp.Substring(23).Trim
                        End If
                        If sArray(0).ToUpper = "UPSTREAMAAFUID" Then
                            AAFUpstreamUID = tmp.Substring(15).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERADDR" Then
                            MasterServerAdr = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERPORT" Then
                            MasterServerPort = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERKRYPT" Then
                            MasterServerKey = tmp.Substring(18).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERUSER" Then
                            MasterServerUserName = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERPASSWORT" Then
                            MasterServerPasswort = tmp.Substring(21).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERGRPRI" Then
                            MasterServerGrPri = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERGRRW" Then
                            MasterServerGrRW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "MASTERSERVERGRRO" Then
                            MasterServerGrRO = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUAUTOFILE" Then
                            eDokuAutoFile = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUXMLDIR" Then
                            eDokuXMLDir = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUAUTOFILEGRPRI" Then
                            eDokuAutoFileGrPri = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUAUTOFILEGRRW" Then
                            eDokuAutoFileGrRW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUAUTOFILEGRRO" Then
                            eDokuAutoFileGrRO = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUXMLFILEGRPRI" Then
                            eDokuXMLFileGrPri = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUXMLFILEGRRW" Then
                            eDokuXMLFileGrRW = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "EDOKUXMLFILEGRRO" Then
                            eDokuXMLFileGrRO = sArray(1).Trim
                        End If
                        ' A non-zero value sets DebugMode, but nothing here sets it back to False,
                        ' so a reload without DEBUG leaves it on.
                        If sArray(0).ToUpper = "DEBUG" Then
                            If Val(sArray(1).Trim) <> 0 Then
                                DebugMode = True
                            End If
                        End If
                        If sArray(0).ToUpper = "EINSATZEXPORTFILE" Then
                            EinsatzExportFile = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "WDX3EINSATZEXPORTFILE" Then
                            WDX3EinsatzExportFile = sArray(1).Trim
                        End If
                        ' Each NBXURLn and UBXURLn key is matched explicitly and takes the raw
                        ' text after "=". Only indexes 0 to 9 are recognised, and other digits are
                        ' ignored.
                        If sArray(0).ToUpper = "NBXURL0" Then
                            NBXURL(0) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL1" Then
                            NBXURL(1) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL2" Then
                            NBXURL(2) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL3" Then
                            NBXURL(3) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL4" Then
                            NBXURL(4) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL5" Then
                            NBXURL(5) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL6" Then
                            NBXURL(6) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL7" Then
                            NBXURL(7) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL8" Then
                            NBXURL(8) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "NBXURL9" Then
                            NBXURL(9) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL0" Then
                            UBXURL(0) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL1" Then
                            UBXURL(1) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL2" Then
                            UBXURL(2) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL3" Then
                            UBXURL(3) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL4" Then
                            UBXURL(4) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL5" Then
                            UBXURL(5) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL6" Then
                            UBXURL(6) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL7" Then
                            UBXURL(7) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL8" Then
                            UBXURL(8) = tmp.Substring(8).Trim
                        End If
                        If sArray(0).ToUpper = "UBXURL9" Then
                            UBXURL(9) = tmp.Substring(8).Trim
                        End If
                        ' Bot and chat IDs are paired by index 0 to 9 and are read from the split
                        ' value, so an unescaped "=" inside them would be cut off.
                        If sArray(0).ToUpper = "TGRBOTID0" Then
                            TGRbotID(0) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID0" Then
                            TGRchatID(0) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID1" Then
                            TGRbotID(1) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID1" Then
                            TGRchatID(1) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID2" Then
                            TGRbotID(2) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID2" Then
                            TGRchatID(2) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID3" Then
                            TGRbotID(3) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID3" Then
                            TGRchatID(3) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID4" Then
                            TGRbotID(4) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID4" Then
                            TGRchatID(4) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID5" Then
                            TGRbotID(5) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID5" Then
                            TGRchatID(5) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID6" Then
                            TGRbotID(6) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID6" Then
                            TGRchatID(6) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID7" Then
                            TGRbotID(7) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID7" Then
                            TGRchatID(7) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID8" Then
                            TGRbotID(8) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID8" Then
                            TGRchatID(8) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRBOTID9" Then
                            TGRbotID(9) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "TGRCHATID9" Then
                            TGRchatID(9) = sArray(1).Trim
                        End If
                        If sArray(0).ToUpper = "AKTIONFILE1" Then
                            AktionFile1 = tmp.Substring(12).Trim
                        End If
                        If sArray(0).ToUpper = "AKTIONFILE2" Then
                            AktionFile2 = tmp.Substring(12).Trim
                        End If
                        If sArray(0).ToUpper = "AKTIONURL1" Then
                            AktionURL1 = tmp.Substring(11).Trim
                        End If
                        If sArray(0).ToUpper = "AKTIONURL2" Then
                            AktionURL2 = tmp.Substring(11).Trim
                        End If
                        If sArray(0).ToUpper = "FEUERSOFTWAREKEY" Then
                            FeuerSoftwareKey = tmp.Substring(17).Trim
                        End If
                        ' A non-empty plaintext Divera key sets cDiveraKey, which triggers
                        ' UpdateDiveracfg after parsing. The encrypted variant below is used only
                        ' when this stays empty.
                        If sArray(0).ToUpper = "DIVERAALARMKEY" Then
                            DiveraAlarmKey = tmp.Substring(15).Trim
                            If DiveraAlarmKey.Length > 0 Then
                                cDiveraKey = True
                            End If
                        End If
                        If sArray(0).ToUpper = "DIVERAALARMKEYKRYPT" Then
                            DiveraKeyKrypt = tmp.Substring(20).Trim
                        End If
                        If sArray(0).ToUpper = "GETDIVERAALARM" Then
                            GetDiveraAlarm = Val(sArray(1))
                        End If
                        If sArray(0).ToUpper = "GETDIVERADATA" Then
                            GetDiveraData = Val(sArray(1))
                        End If

                        If sArray(0).ToUpper = "EMONITOR" Then
                            eMonitorURL = tmp.Substring(9).Trim
                        End If
                        If sArray(0).ToUpper = "XMLINTERVALL" Then
                            XMLIntervall = CInt(Val(sArray(1))) * 1000
                            If XMLIntervall < 20000 And XMLIntervall > 0 Then
                                XMLIntervall = 21123
                            End If
                        End If
                        If sArray(0).ToUpper = "XMLINTERVALLAKTIV" Then
                            ' The active-phase interval uses the same conversion but a floor of
                            ' 20123 ms, so 10 gives 10000, which becomes 20123.
                            XMLIntervallAktiv = CInt(Val(sArray(1))) * 1000
                            If XMLIntervallAktiv < 20000 And XMLIntervallAktiv > 0 Then
                                XMLIntervallAktiv = 20123
                            End If
                        End If
                    End If

                End If
            Loop
            ' Closed before the derived settings below, so the file is released even if a later
            ' step throws.
            Reader.Close()

            ' An eMonitor value with Delimiter carries group fields in front of the URL. The last
            ' part is the URL, and parts 0 to 2 are the Pri, RW and RO groups. For example, four
            ' parts P,W,R,key give URL "key", Pri P, RW W and RO R. With only two parts, RO keeps
            ' its previous value.
            If eMonitorURL.Contains(Delimiter) Then
                Dim tmp1() As String = Split(eMonitorURL, Delimiter)
                eMonitorURL = tmp1(UBound(tmp1))
                eMonitor1GrPri = tmp1(0)
                eMonitor1GrRW = tmp1(1)
                If UBound(tmp1) > 1 Then
                    eMonitor1GrRO = tmp1(2)
                End If
                eMonitorGrPri(1) = eMonitor1GrPri
                eMonitorGrRW(1) = eMonitor1GrRW
                eMonitorGrRO(1) = eMonitor1GrRO
            End If

            ' A value longer than 10 characters that does not start with "http" is treated as a
            ' bare user key and turned into a full URL by prefixing the fixed base address.
            If eMonitorURL.Length > 10 AndAlso Not eMonitorURL.ToLower.StartsWith("http") Then
                eMonitorURL = "https://monitor.dispatch.example/eMonitor/?userkey=" + eMonitorURL
            End If

            ' Decryption happens only when no plaintext value was given. The password is trimmed
            ' only at the start, so trailing spaces from the decrypted text are kept, whereas the
            ' user and Divera key are fully trimmed.
            If SMTPpw <> "" And SMTPPass = "" Then
                SMTPPass = Decrypt(SMTPpw, SMTPKey).TrimStart()
            End If
            If SMTPUserKrypt <> "" And SMTPUser = "" Then
                SMTPUser = Decrypt(SMTPUserKrypt, SMTPKey).Trim
            End If
            If DiveraKeyKrypt <> "" And DiveraAlarmKey = "" Then
                DiveraAlarmKey = Decrypt(DiveraKeyKrypt, DIVERAKey).Trim
            End If

            ' Runs only when a plaintext SMTP user or password was non-empty in the file.
            If cSMTPw Then UpdateSMTPcfg()
            If cDiveraKey Then UpdateDiveracfg()

            ' When Divera alarm fetching is on, a key longer than 10 characters is set and no XML
            ' interval was configured, the defaults become 45000 ms and 33000 ms. Note that any
            ' configured active interval is overwritten in this case.
            If GetDiveraAlarm > 0 And DiveraAlarmKey.Length > 10 And XMLIntervall = 0 Then
                XMLIntervall = 45000
                XMLIntervallAktiv = 33000
            End If

            ' The timestamp comes from FileNameConfigFull rather than the filename parameter, and
            ' is stored in FileConfigTime.
            Dim filenfo As New System.IO.FileInfo(FileNameConfigFull)
            FileConfigTime = filenfo.LastWriteTime

        Catch ex As FileNotFoundException
        Catch ex As Exception
            ' A missing file is caught separately above and ignored without logging. Any other
            ' error is logged here, and settings already parsed before the failure stay applied.
            ' Reader is Nothing only if the StreamReader constructor itself threw.
            ErrLogWrite("LoadConfig: " + ex.ToString)
            If Reader IsNot Nothing Then Reader.Close()
        End Try
    End Sub

End Class
