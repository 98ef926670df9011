' Runs the form's client links: a master server link and two links, one plain and one TLS, that
' carry WebSocket frames. Every handler first checks InvokeRequired and re-runs itself on the UI
' thread through Invoke, so the RecDataOffen* buffers and the status labels are only touched
' there. The master link sends an encrypted LOGIN line on connect. It then splits incoming data on
' CRLF, decrypts each complete line and passes it to PreProcData. The other two links send a
' WebSocket upgrade request on connect and wait for the Sec-WebSocket-Accept reply. After that,
' each frame's text goes to ProcDataTETRAcontrol, and a disconnect resets TCgeraet(1) to
' TCgeraet(4).
Option Explicit On
Imports System.Web.Script.Serialization

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "public Variables"
    Public WithEvents MasterCl As New TCPClientAHK 'Master Server Verbindung
    Public WithEvents TCCl As New TCPClientAHK 'TETRA Control
    Public WithEvents TCClS As New TCPClientSSL 'TETRA Control
    Public WithEvents SSLCl As New TCPClientSSL 'Master Server Verbindung
    Public WithEvents WSSCl1 As New TCPClientSSL 'Upstream Server
    Public WithEvents WSSCl2 As New TCPClientSSL 'Upstream Server Zielgebiet
    Public WithEvents WSSCl3 As New TCPClientSSL 'weiterer Server
    Public WithEvents SSLs As SecureTcpServer
    Public SSLsrvthread As Threading.Thread  'Listen for secure connections
    ''' <summary>
    ''' The string is converted to a date implicitly, following the current culture; it is replaced
    ''' by Now when a login is sent and is shown in the status text.
    ''' </summary>
    Private MasterClConnectionStart As DateTime = "01.01.2000 00:00:00" 'Merkzeit erfolgreiche Anmeldung MasterServer
    Private TCClConnectionStart As DateTime = "01.01.2000 00:00:00" 'Merkzeit erfolgreiche Anmeldung TCC Server
    Private TCl As System.Net.Sockets.TcpClient
    Private UpstrTCl As System.Net.Sockets.TcpClient
    Private WithEvents s As New TCPsck.NetServer 'UI Anbindung
    Private WithEvents sAAF As New TCPsck.NetServer 'Master AAF Connection
    Private WithEvents WSS As New TCPsck.NetServer 'Server für WSS Verbindungen - Redundanz
    Private RecDataOffen As String = ""
    ''' <summary>
    ''' Each RecDataOffen* string holds the unfinished tail of one link's received data. It is
    ''' prepended to that link's next chunk, because one chunk may end in the middle of a line or
    ''' frame.
    ''' </summary>
    Private RecDataOffenMasterCl As String = ""
    Private RecDataOffenTCCl As String = ""
    Private RecDataOffenTCClS As String = ""
    Private RecDataOffenSSLCl As String = ""
    Private RecDataOffenWSSCl() As String = {"", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", "", ""}
    Private TClReceive As String = ""
    Private UpstrTClReceive As String = ""
    Private DataCl() As Byte
    Private UpstrDataCl() As Byte
    Private Lic As New LicenseClass
    Private TimeCheck As DateTime = Now
    Private ConfigArgument As String = Command()
    Private HideDemoMessage As Boolean = False
    Private CookieJar As New Net.CookieCollection
    Private UpstreamAAFcount As Integer = 0
    Private MasterServerCount As Integer = 0
    Private ConnectedClients As String = "#"
    Private FeuerSoftwareCheckTS As Date = "01.01.2018"
    Private DiveraEinsatzCheckTS As Date = "01.01.2018"
    Private DiveraDataCheckTS As Date = "01.01.2018"

#End Region 'public variables

    Private components As System.ComponentModel.IContainer
    Friend WithEvents ColumnHeader8 As System.Windows.Forms.ColumnHeader
    Friend WithEvents TimerMaintenance10min As System.Windows.Forms.Timer
    Friend WithEvents lblStatusUpstreamAAF As System.Windows.Forms.Label
    Friend WithEvents lblUpstream As System.Windows.Forms.Label
    Friend WithEvents lblMaster As System.Windows.Forms.Label
    Friend WithEvents lblMasterStatus As System.Windows.Forms.Label
    Friend WithEvents TimerSSLclient As System.Windows.Forms.Timer
    Friend WithEvents TimerUpdateListView As System.Windows.Forms.Timer
    Friend WithEvents lblFehler As System.Windows.Forms.Label
    Friend WithEvents TimerWDX3Client As System.Windows.Forms.Timer

    ''' <summary>
    ''' InitializeComponent builds the designer controls and has to run before any handler touches
    ''' them.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Connect Master"
    'Anmeldung am MasterServer als Client (Typ 3)
    Private Sub ClientConnectedMaster(ByVal IP As String, ByVal Port As Integer) Handles MasterCl.Connected
        ' Socket events arrive on a worker thread; Invoke runs this same method on the UI thread
        ' and blocks the caller until it returns.
        If Me.InvokeRequired = True Then
            Me.Invoke(New delClientConnected(AddressOf ClientConnectedMaster), New Object() {IP, Port})
        Else
            ' Clearing the buffer stops a leftover from an earlier connection from being glued to
            ' the first new line.
            RecDataOffenMasterCl = ""
            MasterClConnectionStart = Now
            ' LOGIN fields are joined by Delimiter; user name, password, an empty field and
            ' MaxAlterPaket are joined by Delimiter2. The whole text is encrypted with
            ' MasterServerKey, and CRLF is appended outside the encryption so that the receiver
            ' can split lines.
            MasterCl.SendData(Encrypt("LOGIN" & Delimiter & Now.ToString("dd.MM.yy HH:mm:ss") & Delimiter & EigeneID & Delimiter & "04" & Delimiter & "+" & Delimiter &
                                      MasterServerUserName & Delimiter2 & MasterServerPasswort & Delimiter2 & Delimiter2 & MaxAlterPaket.ToString, MasterServerKey) & vbCrLf)
            StatusMaster(MasterServerAdr & ":" & MasterServerPort.ToString & " [" & MasterServerCount.ToString & " seit " & MasterClConnectionStart.ToString("dd.MM. HH:mm") & "]")
        End If
    End Sub

    'ReceiveFrom MasterServer: Datensätze wie von einem Client, ohne Client-ID
    Private Sub RecDataMaster(ByVal Data As String) Handles MasterCl.ReceivedData
        If Me.InvokeRequired = True Then
            ' The IsDisposed check avoids invoking on a form that is already closed.
            If Not Me.IsDisposed Then Me.Invoke(New delRecData(AddressOf RecDataMaster), New Object() {Data})
        Else
            ' For example, the buffer "AB" plus the data "C" & vbCrLf & "DE" gives Lines
            ' {"ABC","DE"}. "DE" is kept for next time, and data ending in CRLF leaves an empty
            ' last element, so the buffer empties.
            Dim Lines() As String = Split(RecDataOffenMasterCl & Data, vbCrLf)
            RecDataOffenMasterCl = Lines(UBound(Lines))
            ' An unterminated rest longer than 32000 characters is thrown away instead of growing
            ' without bound.
            If RecDataOffenMasterCl.Length > 10 * 3200 Then RecDataOffenMasterCl = ""
            Dim Status As String = MasterServerAdr & ":" & MasterServerPort.ToString
            For i As Integer = 0 To UBound(Lines) - 1
                If Lines(i) = "" Then Continue For
                Dim lData As String = Decrypt(Lines(i), MasterServerKey)
                ' Every non-empty line is counted, refused logins included.
                MasterServerCount += 1
                ' A refused login (UNAUTHORIZED, MAXCONN) is shown as it is.
                If lData.StartsWith("UNAUTHORIZED") Or lData.StartsWith("MAXCONN") Then Status = lData.Split(Delimiter)(0) & " " & Status
                ' An empty client ID is passed because these lines do not come from a connected
                ' client.
                PreProcData(lData, "")
            Next
            ' The status text is updated once per received chunk, not once per line.
            StatusMaster(Status & " [" & MasterServerCount.ToString & " seit " & MasterClConnectionStart.ToString("dd.MM. HH:mm") & "]")
        End If
    End Sub
#End Region 'Connect Master

#Region "Connect Control TCC"
    'ReceiveFrom TCC Server
    Private Sub RecDataTC(ByVal Data As String) Handles TCCl.ReceivedData
        If Me.InvokeRequired = True Then
            Dim d As New delRecDataTC(AddressOf RecDataTC)
            Me.Invoke(d, New Object() {Data})
        Else
            'DS Komm.
            Data = RecDataOffenTCCl & Data
            RecDataOffenTCCl = ""
            ' A chunk containing the handshake reply only sets the flag; its content is not parsed
            ' as frames, and the buffer stays empty because it was cleared above.
            If Data.Contains("Sec-WebSocket-Accept:") Then
                TCCl.WebSocketStarted = True
            Else
                If TCCl.WebSocketStarted Then
                    Dim WSSMsg As WSSMsgClass
                    Dim LastMsgLen As Integer = Data.Length
                    ' Each pass parses a frame at the start of Data and, unless its Type is -1 or
                    ' 2, cuts it off. For example, with 30 characters and a PacketLen of 20, the
                    ' loop runs again on the remaining 10; a PacketLen of 10 then ends the loop
                    ' with Data empty.
                    Do
                        WSSMsg = New WSSMsgClass(Data)
                        LastMsgLen = Data.Length
                        If Not WSSMsg.Type = -1 AndAlso Not WSSMsg.Type = 2 Then
                            Data = Data.Substring((WSSMsg.PacketLen)) 'Dateiende oder Fehler 
                            ProcDataTETRAcontrol(WSSMsg.Text)
                        End If
                    Loop While WSSMsg.PacketLen < LastMsgLen
                    ' The plain link caps its rest at 3200 characters.
                    RecDataOffenTCCl = Data
                    If RecDataOffenTCCl.Length > 2 * 1600 Then RecDataOffenTCCl = ""
                End If
            End If
        End If
    End Sub

    Private Sub ClientDisConnectedTC(ByVal Why As String) Handles TCCl.Disconnected, TCClS.Disconnected
        If Me.InvokeRequired = True Then
            Dim d As New delClientDisConnectedTC(AddressOf ClientDisConnectedTC)
            Me.Invoke(d, New Object() {Why})
        Else
            ' Both links share this handler, so losing either one resets all four entries.
            TCgeraet(1) = New TETRAgeraetClass
            TCgeraet(2) = New TETRAgeraetClass
            TCgeraet(3) = New TETRAgeraetClass
            TCgeraet(4) = New TETRAgeraetClass

            ' The notice is only built when an AAF port is configured and at least one AAF client
            ' is connected.
            If AAFLocalPort > 0 Then
                If sAAF.ClientCount > 0 Then
                    Try
                        Dim sndstring As String = ""
                        For i As Integer = 1 To 4
                            ' Only entries whose Idx is above 0 are appended to the message.
                            If TCgeraet(i).Idx > 0 Then
                                sndstring &= Delimiter & TCgeraet(i).ToString
                            End If
                        Next
                        ' The timestamp uses de-DE formatting, and here CRLF is inside the text
                        ' encrypted with AAFServerKey. Any exception is caught, so disconnect
                        ' handling still finishes.
                        sAAF.SendToAllClients(Encrypt(":KA:" & Delimiter & Now.ToString(New System.Globalization.CultureInfo("de-DE")) & sndstring & vbCrLf, AAFServerKey))

                    Catch ex As Exception

                    End Try
                End If
            End If


        End If
    End Sub

    Private Sub ClientConnectedTC(ByVal IP As String, ByVal Port As Integer) Handles TCCl.Connected
        If Me.InvokeRequired = True Then
            Dim d As New delClientConnectedTC(AddressOf ClientConnectedTC)
            Me.Invoke(d, New Object() {IP, Port})
        Else

            Try
                ' The request goes out only while the link is still connected; a send failure is
                ' ignored.
                If TCCl.IsConnected Then TCCl.SendData(TCUpgradeRequest())
            Catch ex As Exception
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The WebSocket upgrade request for /live.json, for the plain and the TLS link.
    ''' </summary>
    Private Function TCUpgradeRequest() As String
        Dim aSndstr As String = "/live.json"
        ' Credentials go into the query only when both user name and password are set and the key
        ' is shorter than 10 characters; otherwise the bare path is used.
        If TCServerUserName <> "" And TCServerPasswort <> "" And TCServerKey.Length < 10 Then aSndstr = "/live.json?user=" & TCServerUserName & "&pw=" & TCServerPasswort
        Dim sndstr As String = ""
        ' The cookie line is added whenever the key is non-empty, independent of the query choice,
        ' so a key of 1 to 9 characters sends both.
        If TCServerKey <> "" Then
            sndstr &= "Cookie: UserKey=" & TCServerKey & vbCrLf
        End If
        Return UpgradeRequest(aSndstr, sndstr)
    End Function

    ''' <summary>
    ''' A WebSocket upgrade request for Target with the extra header lines Headers.
    ''' </summary>
    Private Function UpgradeRequest(ByVal Target As String, ByVal Headers As String) As String
        ' The User-Agent carries the assembly's major.minor.build version. Headers are inserted
        ' right after it, so each header line must already end in CRLF.
        Dim sndstr As String = "GET " & Target & " HTTP/1.1" & vbCrLf & "User-Agent: e:LION Server v" & My.Application.Info.Version.Major.ToString & "." & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString & vbCrLf & Headers
        ' The empty line made by the final double CRLF ends the header block; the server's
        ' Sec-WebSocket-Accept reply is what the receive handlers wait for.
        sndstr &= "Sec-WebSocket-Version: 13" & vbCrLf & "Sec-WebSocket-Key: 9NjxsMu8zUgv+vz8QjJXaQ==" & vbCrLf &
            "Connection: keep-alive, Upgrade" & vbCrLf &
            "Upgrade: websocket" & vbCrLf & vbCrLf
        Return sndstr
    End Function
#End Region 'Connect Control TCC


#Region "Connect Control TCCS"
    'ReceiveFrom TCC SSL Server
    Private Sub RecDataTCS(ByVal Data As String) Handles TCClS.ReceivedData
        If Me.InvokeRequired = True Then
            Dim d As New delRecDataTCS(AddressOf RecDataTCS)
            If Not Me.IsDisposed Then Me.Invoke(d, New Object() {Data})
        Else
            'DS Komm.
            Data = RecDataOffenTCClS & Data
            RecDataOffenTCClS = ""
            If Data.Contains("Sec-WebSocket-Accept:") Then
                TCClS.WebSocketStarted = True
            Else
                If TCClS.WebSocketStarted Then
                    Dim WSSMsg As WSSMsgClass
                    Dim LastMsgLen As Integer = Data.Length
                    Do
                        WSSMsg = New WSSMsgClass(Data)
                        LastMsgLen = Data.Length
                        If Not WSSMsg.Type = -1 AndAlso Not WSSMsg.Type = 2 Then
                            Data = Data.Substring((WSSMsg.PacketLen)) 'Dateiende oder Fehler 
                            ProcDataTETRAcontrol(WSSMsg.Text)
                        End If
                    Loop While WSSMsg.PacketLen < LastMsgLen
                    RecDataOffenTCClS = Data
                    ' The TLS link caps its rest at 32000 characters, ten times the plain link's
                    ' limit.
                    If RecDataOffenTCClS.Length > 10 * 3200 Then RecDataOffenTCClS = ""
                End If
            End If
        End If
    End Sub

    Private Sub ClientConnectedTCS(ByVal IP As String, ByVal Port As Integer) Handles TCClS.Connected
        If Me.InvokeRequired = True Then
            If Not Me.IsDisposed Then Me.Invoke(New delClientConnectedTCS(AddressOf ClientConnectedTCS), New Object() {IP, Port})
        Else
            ' Resetting the buffer and the handshake flag makes each new TLS connection wait for
            ' its own Accept reply before parsing frames.
            RecDataOffenTCClS = ""
            TCClS.WebSocketStarted = False
            Try
                If TCClS.IsConnected Then TCClS.SendData(TCUpgradeRequest())
            Catch ex As Exception
            End Try
        End If
    End Sub

#End Region 'Connect Control TCCS

End Class
