Imports System.Web.Script.Serialization

Partial Public Class Form1

#Region "Divera Abfrage"
    ''' <summary>
    ''' Base address for the REST calls in this region; each request appends its endpoint path and
    ''' the access key.
    ''' </summary>
    Private Const DiveraAPI As String = "https://www.divera247.com/api/"
    Private SSLClConnectionStart As DateTime = Now 'Merkzeit Verbindungsversuch Divera Socket

    ''' <summary>
    ''' Fetches the last alarm of the key; wbCompletedURL hands it to ProcDiveraEinsatzDataLast
    ''' with the group GruppeID (or the EDOKUXMLFILEGR* groups when it is empty).
    ''' </summary>
    Private Sub GetDiveraEinsatz(ByVal DiveraKey As String, ByVal GruppeID As String)
        ' The check time is stamped when the request is issued, not when the reply arrives.
        DiveraEinsatzCheckTS = Now
        StatuseMonitor("Abfrage läuft")
        GetURLAsync(DiveraAPI & "last-alarm?accesskey=" & DiveraKey, GruppeID)
    End Sub

    ''' <summary>
    ''' Fetches the unit data (groups) of the key for ProcDiveraUnitData.
    ''' </summary>
    Private Sub GetDiveraAllData(ByVal DiveraKey As String)
        DiveraDataCheckTS = Now
        GetURLAsync(DiveraAPI & "v2/pull/all?accesskey=" & DiveraKey)
    End Sub

    Private Sub ProcDiveraEinsatzDataLast(ByVal S As String, ByVal URL As String, ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String)
        Try
            Dim Last As Divera_EinsatzLast = New JavaScriptSerializer().Deserialize(Of Divera_EinsatzLast)(S)
            ' A reply without an alarm changes nothing.
            If Last IsNot Nothing AndAlso Last.data IsNot Nothing AndAlso Last.data.id > 0 AndAlso Not IsNothing(Last.data.title) Then
                ProcDiveraEinsatz(Last.data, GrPri, GrRW, GrRO)
            End If
            ' OK is shown even when the reply carried no alarm, but a parse failure jumps to the
            ' Catch and skips it.
            StatuseMonitor(Now.ToString("HH:mm:ss") & " - OK")
        Catch ex As Exception
            ErrLogWrite("ProcDiveraEinsatzDataLast: " & ex.ToString & "=>" & S)
        End Try
    End Sub

    ''' <summary>
    ''' GET of URL as text; "" when it fails.
    ''' </summary>
    Private Function GETHTTPstring(ByVal URL As String, ByVal TimeoutMs As Integer) As String
        Try
            Using Client As New CGWebClient With {.Timeout = TimeoutMs, .Proxy = HTTPProxy}
                Return Client.DownloadString(URL)
            End Using
        Catch ex As Exception
            ' The caller cannot tell a failed request from an empty body, since both yield "".
            ErrLogWrite("GETHTTPstring: " & ex.Message)
            Return ""
        End Try
    End Function
#End Region

#Region "Divera Socket (SSLCl)"
    Private Sub ClientConnectedSSLCl(ByVal IP As String, ByVal Port As Integer) Handles SSLCl.Connected
        ' Socket events arrive off the UI thread and are re-run on it through Invoke. The
        ' IsDisposed check avoids invoking onto a closed form.
        If Me.InvokeRequired Then
            If Not Me.IsDisposed Then Me.Invoke(New delClientConnectedSSLCl(AddressOf ClientConnectedSSLCl), New Object() {IP, Port})
        Else
            ' Clearing the buffer and the handshake flag makes RecDataSSLCl read the next data as
            ' the HTTP upgrade reply, not as frames.
            RecDataOffenSSLCl = ""
            SSLCl.WebSocketStarted = False
            SSLCl.SendData(UpgradeRequest("/socket.io/?EIO=3&transport=websocket", "Host: " & SSLCLURL & vbCrLf))
        End If
    End Sub

    Private Sub ClientDisConnectedSSLCl(ByVal Why As String) Handles SSLCl.Disconnected
        If Me.InvokeRequired Then
            If Not Me.IsDisposed Then Me.Invoke(New delClientDisConnectedSSLCl(AddressOf ClientDisConnectedSSLCl), New Object() {Why})
        Else
            ' The ping timer stops with the connection. RecDataSSLCl turns it on again once the
            ' next handshake completes.
            SSLCl.WebSocketStarted = False
            TimerSSLclient.Enabled = False
            RecDataOffenSSLCl = ""
        End If
    End Sub

    ''' <summary>
    ''' Engine.IO over the WebSocket: 0 opens (ping interval), 40 asks for the authentication,
    ''' 42 carries events, of which a cluster vehicle sets that vehicle's status.
    ''' </summary>
    Private Sub RecDataSSLCl(ByVal Data As String) Handles SSLCl.ReceivedData
        If Me.InvokeRequired Then
            If Not Me.IsDisposed Then Me.Invoke(New delRecDataSSLCl(AddressOf RecDataSSLCl), New Object() {Data})
            Exit Sub
        End If
        Data = RecDataOffenSSLCl & Data
        RecDataOffenSSLCl = ""
        If Not SSLCl.WebSocketStarted Then
            ' Before the handshake reply arrives, chunks without the accept header are dropped.
            ' The buffer was already cleared, so nothing from them is kept.
            If Not Data.Contains("Sec-WebSocket-Accept:") Then Exit Sub
            SSLCl.WebSocketStarted = True
            TimerSSLclient.Enabled = True
            ' Frames may follow the handshake reply in the same chunk.
            Data = Data.Substring(Data.IndexOf(vbCrLf & vbCrLf) + 4)
        End If
        Dim WSSMsg As WSSMsgClass
        Do While Data.Length > 0
            WSSMsg = New WSSMsgClass(Data)
            ' Type -1 ends parsing. The unconsumed rest is saved below for the next chunk.
            If WSSMsg.Type = -1 Then Exit Do
            ' The frame is consumed before it is handled, so a message that throws below cannot
            ' stall the loop.
            Data = Data.Substring(WSSMsg.PacketLen)
            Try
                Dim T As String = WSSMsg.Text
                If T.StartsWith("0{") Then
                    Dim SID As Divera_SID = New JavaScriptSerializer().Deserialize(Of Divera_SID)(T.Substring(1))
                    ' The server's pingInterval is taken as milliseconds, so the timer pings at
                    ' the rate the server requests.
                    If SID.pingInterval > 0 Then TimerSSLclient.Interval = SID.pingInterval
                ElseIf T = "40" Then
                    SSLCl.SendDataByte(WSSencodeMessage(JWTdata()))
                ElseIf T.StartsWith("42[") AndAlso T.Contains(",") Then
                    ' The event name is skipped by cutting at the first comma and trimming
                    ' trailing brackets. Example: 42["x",{"vehicle":{..}}] gives {"vehicle":{..}}.
                    Dim CV As Divera_cluster_vehicle = New JavaScriptSerializer().Deserialize(Of Divera_cluster_vehicle)(T.Substring(T.IndexOf(",") + 1).TrimEnd("]"c))
                    If CV IsNot Nothing AndAlso CV.vehicle IsNot Nothing AndAlso EMtoFMS(CV.vehicle.id.ToString) <> "" Then
                        ' Only vehicles that EMtoFMS maps to a non-empty code get a status.
                        ' fmsstatus_ts is read as Unix seconds in UTC, so 86400 gives 2 Jan 1970
                        ' 00:00 UTC before conversion to local time.
                        SetStatus(EMtoFMS(CV.vehicle.id.ToString), CV.vehicle.fmsstatus_id, New DateTime(1970, 1, 1).AddSeconds(CV.vehicle.fmsstatus_ts).ToLocalTime)
                    End If
                End If
            Catch ex As Exception
                ErrLogWrite("RecDataSSLCl: " & ex.Message & "=>" & WSSMsg.Text)
            End Try
        Loop
        RecDataOffenSSLCl = Data
        ' A remainder over 32000 characters is discarded, so a frame that never completes cannot
        ' grow the buffer without limit.
        If RecDataOffenSSLCl.Length > 10 * 3200 Then RecDataOffenSSLCl = ""
    End Sub
#End Region

End Class
