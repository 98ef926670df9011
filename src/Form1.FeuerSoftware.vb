' Pushes incident, message, vehicle-assignment and vehicle-status data to a FeuerSoftware REST
' interface and sends short Telegram bot messages. Each sender builds a typed request object,
' serializes it with ToJSON and posts it through FeuerSoftSendDataPOST under the caller's key. A
' timer handler keeps up to three TLS WebSocket clients (WSSCl1 to WSSCl3, configured by WSSCl(1)
' to WSSCl(3)) alive. For each slot it creates the client, retries connecting at most once a
' minute, drops a link silent for over 185 seconds, and sends a JWT authenticate frame once the
' handshake has started and a flag asks for it. The senders and the timer handler catch their own
' exceptions and write them to the error log.
Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports System.Net.Sockets
Imports Microsoft.CSharp
Imports System.CodeDom.Compiler
Imports System.Threading
Imports System.Drawing.Imaging

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Wird vom Windows Form-Designer benötigt.

    Public Sub SendTelegramText(Text As String, BotID As String, ChatID As String)
        Try
            ' Bot IDs under 20 characters or chat IDs under 5 characters count as unconfigured,
            ' and the message is dropped without logging. A Nothing argument throws here and ends
            ' up in the catch block.
            If BotID.Length < 20 Or ChatID.Length < 5 Then Exit Sub
            ' Only the message text goes through FixURL before it becomes a query parameter. The
            ' bot ID and chat ID are inserted as given.
            Dim URL As String = "https://api.telegram.org/bot" & BotID & "/sendMessage?chat_id=" & ChatID & "&text=" & FixURL(Text)
            Dim TelegramClient As New CGWebClient
            TelegramClient.URLorg = URL
            TelegramClient.Timeout = 5000
            ' The call returns without waiting for the response, so this catch block only sees
            ' errors raised while the request is being set up.
            TelegramClient.DownloadStringAsync(New Uri(URL))
        Catch ex As Exception
            ErrLogWrite("SendTelegramText:" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The three blocks below differ only in slot index and client field. Slot 1 also drives the
    ''' eMonitor status labels.
    ''' </summary>
    Private Sub TimerWDX3Client_Tick(sender As Object, e As EventArgs) Handles TimerWDX3Client.Tick
        Try
            ' A slot is serviced only when it is active (Active = 1) and has both an address and a
            ' positive port.
            If WSSCl(1).Active = 1 AndAlso WSSCl(1).ServerAdr <> "" And WSSCl(1).ServerPort > 0 Then
                ' An expired token is cleared, so a later authenticate message carries an empty
                ' JWT rather than the stale one.
                If Now > WSSCl(1).JWTvalid Then
                    WSSCl(1).JWT = ""
                End If
                ' On the first tick after activation the client object is only created. Connecting
                ' happens on a later tick.
                If WSSCl1 Is Nothing Then
                    WSSCl1 = New TCPClientSSL
                Else
                    If WSSCl1.IsConnected = False Then
                        WSSCl1.WebSocketStarted = False
                        ' ConnectionStart serves as the retry throttle. After an attempt, every
                        ' tick within the next 60 seconds skips reconnecting, and the first tick
                        ' after that tries again and resets the timestamp.
                        If DateTime.UtcNow.Subtract(WSSCl(1).ConnectionStart).TotalSeconds > 60 Then
                            WSSCl(1).ConnectionStart = DateTime.UtcNow
                            WSSCl1.Connect(WSSCl(1).ServerAdr, WSSCl(1).ServerPort)
                            ' Lets pending UI messages be processed right after the connect call.
                            My.Application.DoEvents()
                            lblEMonitor.Visible = True
                            lblEMonitorStatus.Visible = True
                            lblEMonitor.Text = "WDX3Cl:"
                        End If
                    Else
                        ' The status line shows the connection start and the last-data time, both
                        ' in local time, plus the packet count.
                        StatuseMonitor(WSSCl(1).ConnectionStart.ToLocalTime.ToString("dd.MM. HH:mm") & ">" & WSSCl(1).LastData.ToLocalTime.ToString("HH:mm:ss") & " Pkt:" & WSSCl(1).DataCount.ToString)
                        ' Watchdog: if no data has arrived for more than 185 seconds, the client
                        ' is disconnected and discarded. The next tick creates a fresh client.
                        ' Because ConnectionStart is then already more than 60 seconds old, the
                        ' tick after that reconnects.
                        If DateTime.UtcNow.Subtract(WSSCl(1).LastData).TotalSeconds > 185 Then
                            Try
                                WSSCl1.Disconnect()
                                Sleep(2)
                            Catch ex As Exception

                            End Try
                            WSSCl1 = Nothing
                        ElseIf WSSCl1.WebSocketStarted And WSSCl(1).NeedToSendAuth Then
                            Dim AuthMsg As String = "{ ""type"": ""authenticate"", ""payload"": { ""jwt"": """ & WSSCl(1).JWT & """ } }"
                            ' The flag is cleared before sending, so the frame is attempted once.
                            ' If the send throws, nothing retries it until NeedToSendAuth is set
                            ' again elsewhere.
                            WSSCl(1).NeedToSendAuth = False
                            WSSCl1.SendDataByte(WSSencodeMessage(AuthMsg, 1, True))
                        End If
                    End If
                End If
            End If

            ' Same sequence as slot 1, without updating the status labels.
            If WSSCl(2).Active = 1 AndAlso WSSCl(2).ServerAdr <> "" And WSSCl(2).ServerPort > 0 Then
                If Now > WSSCl(2).JWTvalid Then
                    WSSCl(2).JWT = ""
                End If
                If WSSCl2 Is Nothing Then
                    WSSCl2 = New TCPClientSSL
                Else
                    If WSSCl2.IsConnected = False Then
                        WSSCl2.WebSocketStarted = False
                        If DateTime.UtcNow.Subtract(WSSCl(2).ConnectionStart).TotalSeconds > 60 Then
                            WSSCl(2).ConnectionStart = DateTime.UtcNow
                            WSSCl2.Connect(WSSCl(2).ServerAdr, WSSCl(2).ServerPort)
                            My.Application.DoEvents()
                        End If
                    Else
                        If DateTime.UtcNow.Subtract(WSSCl(2).LastData).TotalSeconds > 185 Then
                            Try
                                WSSCl2.Disconnect()
                                Sleep(2)
                            Catch ex As Exception

                            End Try
                            WSSCl2 = Nothing
                        ElseIf WSSCl2.WebSocketStarted And WSSCl(2).NeedToSendAuth Then
                            Dim AuthMsg As String = "{ ""type"": ""authenticate"", ""payload"": { ""jwt"": """ & WSSCl(2).JWT & """ } }"
                            WSSCl(2).NeedToSendAuth = False
                            WSSCl2.SendDataByte(WSSencodeMessage(AuthMsg, 1, True))
                        End If
                    End If
                End If
            End If

            If WSSCl(3).Active = 1 AndAlso WSSCl(3).ServerAdr <> "" And WSSCl(3).ServerPort > 0 Then
                If Now > WSSCl(3).JWTvalid Then
                    WSSCl(3).JWT = ""
                End If
                If WSSCl3 Is Nothing Then
                    WSSCl3 = New TCPClientSSL
                Else
                    If WSSCl3.IsConnected = False Then
                        WSSCl3.WebSocketStarted = False
                        If DateTime.UtcNow.Subtract(WSSCl(3).ConnectionStart).TotalSeconds > 60 Then
                            WSSCl(3).ConnectionStart = DateTime.UtcNow
                            WSSCl3.Connect(WSSCl(3).ServerAdr, WSSCl(3).ServerPort)
                            My.Application.DoEvents()
                        End If
                    Else
                        If DateTime.UtcNow.Subtract(WSSCl(3).LastData).TotalSeconds > 185 Then
                            Try
                                WSSCl3.Disconnect()
                                Sleep(2)
                            Catch ex As Exception

                            End Try
                            WSSCl3 = Nothing
                        ElseIf WSSCl3.WebSocketStarted And WSSCl(3).NeedToSendAuth Then
                            Dim AuthMsg As String = "{ ""type"": ""authenticate"", ""payload"": { ""jwt"": """ & WSSCl(3).JWT & """ } }"
                            WSSCl(3).NeedToSendAuth = False
                            WSSCl3.SendDataByte(WSSencodeMessage(AuthMsg, 1, True))
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            ' ex.ToString records the stack trace as well as the message.
            ErrLogWrite("TimerWDX3Client_Tick: " & ex.ToString)
        End Try

    End Sub

    Public Sub SendeEinsatzToFeuerSoftware(Eins As EDokuClass, FSkey As String)
        Try
            ' An incident needs an EID and a location. Kommune falls back to Ort and this changes
            ' the caller's object; if both are empty the method exits at the next check.
            If Eins.EID = "" Then Exit Sub
            If Eins.Kommune = "" Then Eins.Kommune = Eins.Ort
            If Eins.Ort = "" Then Exit Sub
            Dim FSEinsatz As New FS_Einsatz_Update
            ' Times are converted to UTC and written in the sortable yyyy-MM-ddTHH:mm:ss form,
            ' with Z appended to mark UTC.
            FSEinsatz.Start = Eins.ZeitBeginn.ToUniversalTime.ToString("s") & "Z"
            FSEinsatz.Keyword = Eins.StichwortText
            FSEinsatz.Facts = Eins.Text
            FSEinsatz.Number = Eins.EID
            If IsNothing(Eins.ZeitEnde) = False Then
                ' End is sent only for a year after 2022, so default or unset end times are left
                ' out of the JSON.
                If Eins.ZeitEnde.Year > 2022 Then FSEinsatz.End = Eins.ZeitEnde.ToUniversalTime.ToString("s") & "Z"
            End If

            FSEinsatz.Address = New FS_Address_Post
            FSEinsatz.Address.Street = Eins.Strasse
            FSEinsatz.Address.HouseNumber = Eins.Hausnummer
            FSEinsatz.Address.City = Eins.Kommune
            FSEinsatz.Address.District = Eins.Ort
            FSEinsatz.Position = New FS_Position
            FSEinsatz.Position.Latitude = Eins.ZielN
            FSEinsatz.Position.Longitude = Eins.ZielE
            FSEinsatz.Reporter = New FS_Reporter
            FSEinsatz.Reporter.Name = Eins.MeldenderName
            FSEinsatz.Reporter.PhoneNumber = Eins.MeldenderTelefon
            Dim Post As String = ToJSON(FSEinsatz)
            ' EID travels as Number, and the query requests the byNumber update strategy.
            FeuerSoftSendDataPOST("/interfaces/public/operation?updateStrategy=byNumber", FSkey, Post)
        Catch ex As Exception
            ErrLogWrite("SendeEinsatzToFeuerSoftware:" & ex.ToString)
        End Try
    End Sub

    Public Sub SendeEinsatzMeldungToFeuerSoftware(EID As String, M As eMonitorMeldungClass, mTyp As String, FSkey As String)
        Try
            Dim FSEinsatz As New FS_Einsatz_Meldung
            FSEinsatz.TimeStamp = M.ZeitDT.ToUniversalTime.ToString("s") & "Z"
            FSEinsatz.MessageText = M.Meldung
            ' A message type other than LEIS is prefixed to the text. For example, mTyp "ABC" with
            ' message "x" gives "ABC: x". An empty type or LEIS leaves the text unprefixed.
            If mTyp <> "" AndAlso mTyp <> "LEIS" Then FSEinsatz.MessageText = mTyp & ": " & M.Meldung
            FSEinsatz.SenderName = M.Einsatzmittel
            FSEinsatz.ReceiverName = M.Empfaenger
            Dim Post As String = ToJSON(FSEinsatz)
            ' Posts to the message endpoint of the operation identified by EID.
            FeuerSoftSendDataPOST("/interfaces/public/operation/" & EID & "/message", FSkey, Post)
        Catch ex As Exception
            ErrLogWrite("SendeEinsatzMeldungToFeuerSoftware:" & ex.ToString)
        End Try
    End Sub

    Public Sub SendeEinsatzEMToFeuerSoftware(EID As String, F As EDokuFahrzeugClass, ISSI As String, FSkey As String)
        Try
            Dim FSEinsatzEM As New FS_Einsatz_EM
            FSEinsatzEM.Name = F.Name
            FSEinsatzEM.RadioID = ISSI
            ' Without an ISSI, the vehicle name is used as the radio ID.
            If ISSI = "" Then FSEinsatzEM.RadioID = F.Name
            ' A status time is included only if its year is after 2024, which filters out default
            ' DateTime values. Only statuses 1, 2, 3, 4, 7 and 8 are transmitted.
            If F.DateTimeS1.Year > 2024 Then FSEinsatzEM.Status1 = F.DateTimeS1.ToUniversalTime.ToString("s") & "Z"
            If F.DateTimeS2.Year > 2024 Then FSEinsatzEM.Status2 = F.DateTimeS2.ToUniversalTime.ToString("s") & "Z"
            If F.DateTimeS3.Year > 2024 Then FSEinsatzEM.Status3 = F.DateTimeS3.ToUniversalTime.ToString("s") & "Z"
            If F.DateTimeS4.Year > 2024 Then FSEinsatzEM.Status4 = F.DateTimeS4.ToUniversalTime.ToString("s") & "Z"
            If F.DateTimeS7.Year > 2024 Then FSEinsatzEM.Status7 = F.DateTimeS7.ToUniversalTime.ToString("s") & "Z"
            If F.DateTimeS8.Year > 2024 Then FSEinsatzEM.Status8 = F.DateTimeS8.ToUniversalTime.ToString("s") & "Z"
            Dim Post As String = ToJSON(FSEinsatzEM)
            FeuerSoftSendDataPOST("/interfaces/public/operation/" & EID & "/assignment", FSkey, Post)
        Catch ex As Exception
            ErrLogWrite("SendeEinsatzEMToFeuerSoftware:" & ex.ToString)
        End Try
    End Sub

    Public Sub SendeEMToFeuerSoftware(ISSI As String, Status As Integer, StatusTS As DateTime, Pos_Lat As Double, Pos_Lon As Double, PosTS As DateTime, FSkey As String)
        Try
            ' Status 0 is treated as nothing to report, so no request is sent.
            If Status = 0 Then Exit Sub
            Dim FSEM As New FS_Vehicle_Status
            FSEM.Status = Status
            If StatusTS.Year > 2024 Then FSEM.StatusTimestamp = StatusTS.ToUniversalTime.ToString("s") & "Z"
            ' Position is attached only when latitude exceeds 1 and its timestamp year is after
            ' 2024. A zero position is therefore omitted, while longitude is not checked.
            If Pos_Lat > 1 And PosTS.Year > 2024 Then
                FSEM.Position = New FS_Position
                FSEM.Position.Latitude = Pos_Lat
                FSEM.Position.Longitude = Pos_Lon
                FSEM.PositionTimestamp = PosTS.ToUniversalTime.ToString("s") & "Z"
            End If
            Dim Post As String = ToJSON(FSEM)
            ' Only the ISSI is escaped, with FixURLpath, because it forms a path segment.
            FeuerSoftSendDataPOST("/interfaces/public/vehicle/" & FixURLpath(ISSI) & "/status", FSkey, Post)
        Catch ex As Exception
            ErrLogWrite("SendeEMToFeuerSoftware:" & ex.ToString)
        End Try
    End Sub

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            ' Designer-created components are disposed only on explicit disposal, not during
            ' finalization.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Runs in Finally so the base form is disposed even if component disposal throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

End Class
