#Region "Imports"

Imports System.IO

#End Region

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Form Member"

#End Region

#Region "Form Events"

    ''' <summary>
    ''' Startup runs in a fixed order: vendor, then working directory, then config file, then
    ''' licence and demo state, then listeners, then settings and incident data, then timers. Later
    ''' steps read globals that LoadConfig fills in. Any exception is logged at the end, and the
    ''' rest of startup is skipped.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            StartTime = Now
            ' Slots 0 to 4 are created here. The keepalive tick reads Idx of slots 1 to 4, so each
            ' slot must exist before the timers run.
            TCgeraet(0) = New TETRAgeraetClass
            TCgeraet(1) = New TETRAgeraetClass
            TCgeraet(2) = New TETRAgeraetClass
            TCgeraet(3) = New TETRAgeraetClass
            TCgeraet(4) = New TETRAgeraetClass
            For i As Integer = 0 To UBound(WSSCl)
                WSSCl(i) = New WSSClClass
            Next

            ' Later .NET web requests in this process may use only TLS 1.2 or TLS 1.1.
            Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12 Or Net.SecurityProtocolType.Tls11

            ' The vendor is taken from the executable path, ignoring case. If both words appear,
            ' the second check wins. If neither appears, AppVendor keeps the value it had before.
            If Application.ExecutablePath.ToLower.Contains("v100") Then AppVendor = "MelveMex"
            If Application.ExecutablePath.ToLower.Contains("dravaza") Then AppVendor = "dravaZa"

            If AppVendor = "MelveMex" Then
                FileNameConfig = "MelveMex-Server.cfg"
                AppName = "MelveMex-Server"
                LogExtension = ".v100"
            End If

            If AppVendor = "dravaZa" Then
                FileNameConfig = "Server.cfg"
                AppName = "e:LION-Server"
            End If

            ' The title is name plus major.minor.build. The licence check further down replaces it
            ' with a suffixed version.
            Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build

            Dim ConfigFile = ""

            Dim ConfigDir As String = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\" & AppVendor & "\"

            'Config Datei im Programmverzeichnis suchen oder aber die USB-Anzeigedatei suchen
            WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar
            ' A "-USB.txt" marker in the current directory points WorkDir at the vendor folder
            ' under the shared application-data path.
            If My.Computer.FileSystem.FileExists("-USB.txt") Then
                WorkDir = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & Path.DirectorySeparatorChar & AppVendor & Path.DirectorySeparatorChar
            End If

            ' If "_USB.txt" and the config file both sit in the current directory, the current
            ' directory is kept. Otherwise the vendor folder is used when it holds any of the
            ' three config names.
            If My.Computer.FileSystem.FileExists("_USB.txt") And My.Computer.FileSystem.FileExists(FileNameConfig) Then
                WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar
            Else
                ' All three checks assign the same ConfigDir, so any single match is enough.
                If My.Computer.FileSystem.FileExists(ConfigDir & "EVA-Server.cfg") Then WorkDir = ConfigDir
                If My.Computer.FileSystem.FileExists(ConfigDir & "Server.cfg") Then WorkDir = ConfigDir
                If My.Computer.FileSystem.FileExists(ConfigDir & FileNameConfig) Then WorkDir = ConfigDir
            End If

            ' If the chosen folder does not exist, for example a vendor folder that was never
            ' created, WorkDir falls back to the current directory.
            If Not My.Computer.FileSystem.DirectoryExists(WorkDir) Then
                WorkDir = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar
            End If

            ' Only here is ConfigArgument set: it is the whole lowercased command line minus
            ' "/nowarn". For example, "/nowarn other.cfg" gives "other.cfg" and also hides the
            ' startup demo notice.
            If Command.ToLower.Contains("/nowarn") Then
                ConfigArgument = Command.ToLower.Replace("/nowarn", "").Trim
                HideDemoMessage = True
            End If

            ' An explicit config name is looked up relative to WorkDir. WorkDir becomes the
            ' current directory even if the file turns out to be missing.
            If ConfigArgument.Trim <> "" Then
                FileNameConfig = ConfigArgument.Trim

                My.Computer.FileSystem.CurrentDirectory = WorkDir
                If My.Computer.FileSystem.FileExists(FileNameConfig) Then
                    ConfigFile = FileNameConfig
                End If
            Else
                ' With no argument, if the vendor's file is absent from WorkDir, EVA-Server.cfg
                ' and then Server.cfg are tried. If both exist, Server.cfg wins.
                If Not My.Computer.FileSystem.FileExists(WorkDir & FileNameConfig) Then
                    If My.Computer.FileSystem.FileExists(WorkDir & "EVA-Server.cfg") Then FileNameConfig = "EVA-Server.cfg"
                    If My.Computer.FileSystem.FileExists(WorkDir & "Server.cfg") Then FileNameConfig = "Server.cfg"
                End If

                ' The current directory moves to WorkDir only when the file is found there.
                ' Otherwise the name is tried in the unchanged current directory. Later relative
                ' paths (FMS files, Einsätze, logs) depend on which directory results.
                If My.Computer.FileSystem.FileExists(WorkDir & FileNameConfig) Then
                    ConfigFile = FileNameConfig
                    My.Computer.FileSystem.CurrentDirectory = WorkDir
                Else
                    If My.Computer.FileSystem.FileExists(FileNameConfig) Then
                        ConfigFile = FileNameConfig
                    End If
                End If
            End If

            ' If the name is still unresolved or the file is missing by now, End terminates the
            ' process once the message is dismissed.
            If Not My.Computer.FileSystem.FileExists(ConfigFile) Or ConfigFile = "" Then
                MessageBox.Show("Die Datei " & FileNameConfig & " konnte nicht gefunden werden. Bitte prüfen Sie die Konfiguration.", "Fehlende Datei", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End
            End If

            ' Set before loading: LoadConfig reads the file's time and may rewrite it.
            FileNameConfigFull = ConfigFile
            LoadConfig(ConfigFile)

            ' FMS.csv is preferred and stored in FileNameFMS, which the keepalive tick watches for
            ' reloads. FMS.txt is loaded without changing FileNameFMS.
            If My.Computer.FileSystem.FileExists("FMS.csv") Then
                FileNameFMS = "FMS.csv"
                LoadFMS("FMS.csv")
            Else
                LoadFMS("FMS.txt")
            End If


            ' A stored first-start date in 1999 on day 31 is treated as unset and replaced with
            ' the current time.
            If My.Settings.ProgrammErsterStart.Year = 1999 And My.Settings.ProgrammErsterStart.Day = 31 Then
                My.Settings.ProgrammErsterStart = Now
            End If

            ' If the first start lies within 15 days in either direction, DemoRunTime becomes 120
            ' minutes.
            If Math.Abs(Date.Now.Subtract(My.Settings.ProgrammErsterStart).TotalDays) < 15 Then
                DemoRunTime = 120
            End If

            If LizenzKey = "OLD_LICENSE_KEY_PLACEHOLDER" Then
                LizenzKey = "NEW_LICENSE_KEY_PLACEHOLDER"
            End If

            If LizenzKey.Trim <> "" Then
                Lic.LizenzKey = LizenzKey
            End If

            ' Demo mode follows from the licence object: a program ID outside 5 to 6, expiry, or
            ' fewer than one connection. The last case also forces the notice to show and sets a
            ' 10-minute run time.
            If Lic.ProgramID < 5 Or Lic.ProgramID > 6 Or Lic.Expired Then
                DemoMode = 1
            End If
            If Lic.MaxConnections < 1 Then
                Lic.Expired = True
                DemoMode = 1
                HideDemoMessage = False
                DemoRunTime = 10
            End If

            ' In demo mode the licence update check runs at once. With a licence it runs only when
            ' expiry is less than 90 days away, which includes dates already past.
            If DemoMode = 1 Then
                Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " [DEMO]"
                CheckLizenzUpdate()
            Else
                Me.Text = AppName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & " [" & Lic.Name & "]"

                If Lic.Expiration.Subtract(Now).TotalDays < 90 Then
                    CheckLizenzUpdate()
                End If
            End If

            ' The box is modal, so opening the listeners waits until the user dismisses it.
            If DemoMode = 1 And Not HideDemoMessage Then MessageBox.Show("Diese Test-Version von " & AppName & " beendet sich nach " & DemoRunTime.ToString & " Minuten automatisch.", AppName & " DEMO", MessageBoxButtons.OK, _
            MessageBoxIcon.Exclamation, _
            MessageBoxDefaultButton.Button1)

            ' A listener is opened only for a positive port that is not already open. The
            ' keepalive tick retries any listener that is closed.
            If AAFLocalPort > 0 AndAlso sAAF.Open = False Then
                sAAF.Listen(AAFLocalPort)
            End If

            If LocalPort > 0 AndAlso s.Open = False Then
                s.Listen(LocalPort)
            End If

            'Upgrade Einstellungen
            If My.Settings.CallSettingsUpgrade = True Then
                ' Upgrade runs once, guarded by the flag, and before SettingsLoad reads the
                ' settings.
                My.Settings.Upgrade()
                My.Settings.CallSettingsUpgrade = False
            End If

            ' Settings load first, then incident files, then the list view, then vehicle status.
            SettingsLoad()
            LadeEMSdaten()
            UpdateListView()
            LoadFzgStatus()

            'Verbindung Testen wenn eingetragen
            If UpstreamAAFServerMode > 0 And UpstreamAAFServerAddr.Trim <> "" Then
                ' Any one of the three upstream configurations enables the shared connection
                ' timer.
                TimerUpstreamConn.Enabled = True
                lblUpstream.Visible = True
                lblStatusUpstreamAAF.Visible = True
            End If

            If MasterServerAdr <> "" And MasterServerPort > 0 And MasterServerUserName <> "" Then
                TimerUpstreamConn.Enabled = True
                lblMaster.Visible = True
                lblMasterStatus.Visible = True
            End If

            If TCServerAdr <> "" And TCServerPort > 0 Then
                TimerUpstreamConn.Enabled = True
            End If

            ' Five different sources can enable file polling. The XMLIntervall check that follows
            ' overrides all of them.
            If eDokuAutoFile.Trim <> "" Then
                TimerAutoFileCheck.Enabled = True
            End If

            If eDokuXMLDir.Trim <> "" Then
                TimerAutoFileCheck.Enabled = True
            End If

            If eMonitorURL.Trim <> "" Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
            End If

            ' The timer needs a key longer than 20 characters here, but the immediate fetch
            ' further down needs only more than 10. If Divera is also configured, its label text
            ' is set last and wins.
            If FeuerSoftwareKey.Length > 20 Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
                lblEMonitor.Text = "FSconct:"
            End If

            ' Divera needs a key longer than 20 characters plus at least one of alarm polling or
            ' data polling.
            If DiveraAlarmKey.Length > 20 And (GetDiveraAlarm > 0 Or GetDiveraData > 0) Then
                TimerAutoFileCheck.Enabled = True
                lblEMonitor.Visible = True
                lblEMonitorStatus.Visible = True
                lblEMonitor.Text = "Divera:"
            End If

            ' A zero or negative XMLIntervall disables polling no matter which source enabled it.
            If XMLIntervall <= 0 Then TimerAutoFileCheck.Enabled = False

            ' The log folder is relative to the current directory, which is WorkDir whenever the
            ' config was found there.
            LogDirFull = My.Computer.FileSystem.CurrentDirectory & Path.DirectorySeparatorChar & LogDir & Path.DirectorySeparatorChar

            Try
                ' Failing to create the log folder terminates the process.
                If Not My.Computer.FileSystem.DirectoryExists(LogDirFull) Then
                    My.Computer.FileSystem.CreateDirectory(LogDirFull)
                End If
            Catch ex As Exception
                ErrLogWrite("Err: Konnte Verzeichnis für Logs nicht erstellen.")
                End
            End Try

            ' HTTPServerPort is a string, so any non-blank value starts the server.
            If HTTPServerPort.Trim <> "" Then
                StartHTTPServer(HTTPServerPort)
            End If
            If SSLServerPort > 0 Then
                StartSSLServer()
            End If

            If FeuerSoftwareKey.Length > 10 Then
                GetFeuerSoftwareEinsatz()
            End If

            'Neuen JWT-Key holen
            If SSLCLURL <> "" And SSLCLJWTURL <> "" Then
                ' The JWT is refreshed when it is empty or expires within a day. The reply must
                ' contain "data" and "jwt" keys before it is deserialized, and it is applied only
                ' when success is true.
                TimerUpstreamConn.Enabled = True
                If SSLCLJWT = "" Or Now.AddDays(1) > SSLCLJWTexp Then
                    Dim OrganizeAccount As String = GETHTTPstring(SSLCLJWTURL, 3000)
                    If OrganizeAccount.Contains("""data""") And OrganizeAccount.Contains("""jwt""") Then
                        Dim ser As New System.Web.Script.Serialization.JavaScriptSerializer
                        Dim m As Divera_result_JWT = ser.Deserialize(Of Divera_result_JWT)(OrganizeAccount)
                        If m.success = True Then UpdateJWTSSLcl(m.data.jwt)
                    End If
                End If

                ' Or evaluates both operands. A new client connecting on port 443 is created when
                ' there is none or the existing one is disconnected.
                If SSLCl Is Nothing Or (Not SSLCl Is Nothing AndAlso SSLCl.IsConnected = False) Then
                    SSLCl = New TCPClientSSL
                    SSLCl.Connect(SSLCLURL, 443)
                End If
            End If

        Catch ex As Exception
            ' The error is logged, and everything after the failing step is skipped.
            ErrLogWrite("Form1_Load: " & ex.ToString)
        End Try
    End Sub
#End Region

#Region "Methoden"

    ''' <summary>
    ''' Liest die Daten der Einsätze aus dem eingestellten Verzeichnis
    ''' </summary>
    Private Sub LadeEMSdaten(Optional ByVal Verz As String = "")

        ' The default is Einsätze under the current directory. It is created if missing, so
        ' GetFiles does not fail.
        If Verz = "" Then Verz = My.Computer.FileSystem.CurrentDirectory & "\Einsätze\"
        If Not Verz.EndsWith("\") Then Verz &= "\"

        If Not My.Computer.FileSystem.DirectoryExists(Verz) Then
            My.Computer.FileSystem.CreateDirectory(Verz)
        End If

        Dim dir As New IO.DirectoryInfo(Verz)
        Dim gs As IO.FileInfo()
        ' "20*" matches files whose names start with 20. .eva files are read first, then files
        ' with LogExtension.
        gs = dir.GetFiles("20*.eva")
        Dim LoadedEintrag As Boolean = False
        For Each f2 As IO.FileInfo In gs
            ' Only files written within the last MaxAlterPaket hours are read; with 12, a file
            ' written 13 hours ago is skipped. LoadedEintrag is still set for every match, so the
            ' list refreshes whenever any file exists.
            If Now.Subtract(f2.LastWriteTime).TotalHours < MaxAlterPaket Then
                LogRead(f2.FullName, False)
            End If
            ' DoEvents keeps the window responsive, but timer ticks can run in the middle of
            ' loading.
            My.Application.DoEvents()
            LoadedEintrag = True
        Next

        gs = dir.GetFiles("20*" & LogExtension)
        For Each f2 As IO.FileInfo In gs
            If Now.Subtract(f2.LastWriteTime).TotalHours < MaxAlterPaket Then
                LogRead(f2.FullName, False)
            End If
            My.Application.DoEvents()
            LoadedEintrag = True
        Next

        If LoadedEintrag Then
            UpdateListView()
        End If

    End Sub

    ''' <summary>
    ''' Every file with LogExtension is passed to LogReadWriteDecrypt, with no age filter. Unlike
    ''' loading, the directory is not created here, so it must already exist.
    ''' </summary>
    Private Sub ConvertEMSdaten(Optional ByVal Verz As String = "")
        If Verz = "" Then Verz = My.Computer.FileSystem.CurrentDirectory & "\Einsätze\"
        If Not Verz.EndsWith("\") Then Verz &= "\"

        Dim dir As New IO.DirectoryInfo(Verz)
        Dim gs As IO.FileInfo()
        gs = dir.GetFiles("20*" & LogExtension)
        For Each f2 As IO.FileInfo In gs
            LogReadWriteDecrypt(f2.FullName)
            My.Application.DoEvents()
        Next
    End Sub

    ''' <summary>
    ''' Only the group whose ID equals PriGr produces a message. It lists that group followed by
    ''' each group found in its Untergruppen, or every group when the list contains "*". An empty
    ''' GruppenListe sends nothing.
    ''' </summary>
    Private Sub SendeGruppenToClient(ByVal ClID As String, ByVal PriGr As String)
        If GruppenListe.Count >= 1 Then
            Dim output As String = ""

            For Each c As EDokuGruppenListeClass In GruppenListe
                If PriGr = c.ID Then
                    output = "GRUPPEN" & Delimiter & Date.Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "07" & Delimiter & "+" & Delimiter & c.ID & Delimiter2 & c.Name
                    ' The list is wrapped in "$" and tested with Contains. For example,
                    ' Untergruppen "A$B" becomes "$A$B$", which matches IDs A and B.
                    Dim p As String = "$" & c.Untergruppen & "$"
                    For x As Integer = 0 To GruppenListe.Count - 1
                        If p.Contains(GruppenListe(x).ID) Or p.Contains("$*$") Then
                            output &= Delimiter & GruppenListe(x).ID & Delimiter2 & GruppenListe(x).Name
                        End If
                    Next
                    s.SendToClient_byIPPort(ClID, Encrypt(output, edServerKey) & vbCrLf, True)
                End If
            Next
        End If
    End Sub

    Private Sub SendeEinsatzToClient(ByVal ClID As String, ByVal TT As String)

        ' The EID is the text before the first Delimiter, or the whole trimmed text when no
        ' Delimiter is present.
        Dim EID As String = TT.Trim
        If TT.Contains(Delimiter) Then
            EID = TT.Split(Delimiter)(0)
        End If

        ' For every other client on the same incident that has a ChatName, a type "90" entry with
        ' a fixed timestamp is sent to ClID. The same loop runs again after the packets.
        For Each c As ClientClass In ClColl
            If Not c.IPPort = "" Then
                If Not c.CLID = ClID Then
                    If Not c.ChatName = "" Then
                        If EID = c.EID Then

                            Dim o As String = EID & Delimiter & "01.01.15 00:00:00" & Delimiter & c.CLID & Delimiter & "90" & Delimiter & "+" & Delimiter & c.ChatName & Delimiter2
                            s.SendToClient_byIPPort(ClID, Encrypt(o, edServerKey) & vbCrLf, True)
                            Sleep(1)
                        End If
                    End If
                End If
            End If
        Next

        ' The stored packet slots are sent from index 0 onward and stop at the first unset slot.
        ' Slots must therefore be filled without gaps.
        Dim gNr As Integer = PaketNr(EID)

        If Paket(gNr, 0) IsNot Nothing Then
            For index1 As Integer = 0 To UBound(Paket, 2)
                If Paket(gNr, index1) Is Nothing Then Exit For
                s.SendToClient_byIPPort(ClID, Encrypt(Paket(gNr, index1), edServerKey) & vbCrLf, True)
                My.Application.DoEvents()
                ' Sleep(1) spaces out the individual sends to the client.
                Sleep(1)
            Next index1
        End If

        For Each c As ClientClass In ClColl
            If Not c.IPPort = "" Then
                If Not c.CLID = ClID Then
                    If Not c.ChatName = "" Then
                        If EID = c.EID Then

                            Dim o As String = EID & Delimiter & "01.01.15 00:00:00" & Delimiter & c.CLID & Delimiter & "90" & Delimiter & "+" & Delimiter & c.ChatName & Delimiter2
                            s.SendToClient_byIPPort(ClID, Encrypt(o, edServerKey) & vbCrLf, True)
                            Sleep(1)
                        End If
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' The incident's packets are broadcast to the given groups using the same stop-at-first-gap
    ''' rule. Errors are logged rather than thrown.
    ''' </summary>
    Private Sub SendeEinsatzToMasterClients(ByVal EIDx As String, ByVal GrPRI As String, ByVal GrRW As String, ByVal GrRO As String)
        Try
            Dim gNr As Integer = PaketNr(EIDx)

            If Paket(gNr, 0) IsNot Nothing Then
                For index1 As Integer = 0 To UBound(Paket, 2)
                    If Paket(gNr, index1) IsNot Nothing Then
                        s.SendToAllClients(Paket(gNr, index1) & vbCrLf, GrPRI, GrRW, GrRO, edServerKey, 0, 3)
                        Sleep(1)
                    Else
                        Exit For
                    End If
                Next index1
            End If

        Catch ex As Exception
            ErrLogWrite("SendeEinsatzToMasterClients: " & ex.ToString)
        End Try
    End Sub

#End Region
End Class
