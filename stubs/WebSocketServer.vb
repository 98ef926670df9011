Imports System.Net.Security
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Stand-in for the WebSocket servers the EVA server connects to as a client: the TETRA
''' control gateway (TETRACONTROLSERVER*, /live.json) and the Divera socket link (SSLCLURL).
''' It takes one client at a time, answers its upgrade request and prints the frames it sends;
''' each given line goes as an unmasked text frame to the client connected then. With a PFX
''' (name ending in .pfx, optionally followed by its password) it speaks TLS.
''' </summary>
Module WebSocketServer

    Private Current As Stream
    Private ReadOnly WriteLock As New Object

    Sub Run(ByVal Port As Integer, ByVal Rest() As String)
        Dim Pfx As String = Rest.FirstOrDefault(Function(a) a.ToLower.EndsWith(".pfx"))
        Dim Cert As X509Certificate2 = Nothing
        If Pfx IsNot Nothing Then
            Dim i As Integer = Array.IndexOf(Rest, Pfx)
            Cert = New X509Certificate2(Pfx, If(Rest.Length > i + 1, Rest(i + 1), ""))
            Rest = Rest.Take(i).ToArray
        End If
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("listening " & Port)
        Dim Sender As New Thread(Sub()
                                     For Each l As String In InputLines(Rest)
                                         Dim Frame() As Byte = EncodeFrame(Encoding.UTF8.GetBytes(l))
                                         Do
                                             SyncLock WriteLock
                                                 Try
                                                     If Current IsNot Nothing Then
                                                         Current.Write(Frame, 0, Frame.Length)
                                                         Current.Flush()
                                                         Exit Do
                                                     End If
                                                 Catch
                                                     Current = Nothing
                                                 End Try
                                             End SyncLock
                                             Thread.Sleep(100)
                                         Loop
                                     Next
                                 End Sub) With {.IsBackground = True}
        Sender.Start()
        Do
            Using Client As TcpClient = Listener.AcceptTcpClient()
                Try
                    Serve(Client, Cert)
                Catch ex As Exception
                    Console.WriteLine("error " & ex.Message)
                End Try
                SyncLock WriteLock
                    Current = Nothing
                End SyncLock
                Console.WriteLine("<closed>")
            End Using
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient, ByVal Cert As X509Certificate2)
        Dim Stream As Stream = Client.GetStream()
        If Cert IsNot Nothing Then
            Dim Ssl As New SslStream(Stream)
            Ssl.AuthenticateAsServer(Cert)
            Stream = Ssl
        End If
        Dim Key As String = ""
        For Each Line As String In ReadHead(Stream)
            Console.WriteLine(Line)
            ' A request lacking this header or the Upgrade headers is still answered with 101,
            ' where a real WebSocket server rejects the handshake.
            If Line.StartsWith("Sec-WebSocket-Key:", StringComparison.OrdinalIgnoreCase) Then Key = Line.Substring(18).Trim
        Next
        Dim Accept As String = Convert.ToBase64String(SHA1.Create().ComputeHash(Encoding.ASCII.GetBytes(Key & "258EAFA5-E914-47DA-95CA-C5AB0DC85B11")))
        Dim Reply() As Byte = Encoding.ASCII.GetBytes("HTTP/1.1 101 Switching Protocols" & vbCrLf & "Upgrade: websocket" & vbCrLf &
                                                     "Connection: Upgrade" & vbCrLf & "Sec-WebSocket-Accept: " & Accept & vbCrLf & vbCrLf)
        SyncLock WriteLock
            Stream.Write(Reply, 0, Reply.Length)
            Stream.Flush()
            Current = Stream
        End SyncLock
        Console.WriteLine("upgraded")
        PrintFrames(Stream)
    End Sub

    ''' <summary>A final unmasked text frame.</summary>
    Private Function EncodeFrame(ByVal Payload() As Byte) As Byte()
        Dim Header As New List(Of Byte) From {&H81}
        If Payload.Length < 126 Then
            Header.Add(CByte(Payload.Length))
        ElseIf Payload.Length < 65536 Then
            Header.AddRange({126, CByte(Payload.Length >> 8), CByte(Payload.Length And &HFF)})
        Else
            Header.Add(127)
            For Shift As Integer = 56 To 0 Step -8
                Header.Add(CByte((CLng(Payload.Length) >> Shift) And &HFF))
            Next
        End If
        Return Header.Concat(Payload).ToArray
    End Function

    ''' <summary>Prints each frame as its opcode name and payload, until the client closes.</summary>
    Private Sub PrintFrames(ByVal Stream As Stream)
        Do
            Dim Head() As Byte = ReadBytes(Stream, 2)
            Dim Len As Long = Head(1) And &H7F
            If Len = 126 Then Len = ReadBytes(Stream, 2).Aggregate(0L, Function(a, b) a * 256 + b)
            If Len = 127 Then Len = ReadBytes(Stream, 8).Aggregate(0L, Function(a, b) a * 256 + b)
            ' Unmasked client frames are accepted here, while the WebSocket protocol has a server
            ' close the connection when a client frame is unmasked.
            Dim Mask() As Byte = If((Head(1) And &H80) <> 0, ReadBytes(Stream, 4), New Byte() {0, 0, 0, 0})
            Dim Payload() As Byte = ReadBytes(Stream, CInt(Len))
            For i As Integer = 0 To Payload.Length - 1
                Payload(i) = Payload(i) Xor Mask(i Mod 4)
            Next
            Dim Name As String = "frame" & (Head(0) And &HF)
            Select Case Head(0) And &HF
                Case 1 : Name = "text"
                Case 2 : Name = "binary"
                Case 8 : Name = "close"
                ' Ping and close frames are only printed: no pong or closing frame is sent back,
                ' unlike a real server, and fragments of one message print as separate frames.
                Case 9 : Name = "ping"
                Case 10 : Name = "pong"
            End Select
            Console.WriteLine(Name & " " & Encoding.UTF8.GetString(Payload))
        Loop
    End Sub

End Module
