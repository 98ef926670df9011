''' <summary>
''' Stand-in for the SMTP server the EVA server sends its mails to (SMTPSERVER/SMTPPORT,
''' SMTPSSL=0): HELO/EHLO, MAIL FROM, RCPT TO, DATA, RSET, NOOP, QUIT, without STARTTLS or
''' authentication. Each message is written to DIR/mail-N.eml with its envelope recipients.
''' </summary>
Module SmtpServer

    Private Count As Integer = 0

    Sub Run(ByVal Port As Integer, ByVal Rest() As String)
        Dim Dir As String = Rest(0)
        Directory.CreateDirectory(Dir)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("listening " & Port)
        Do
            Dim Client As TcpClient = Listener.AcceptTcpClient()
            Dim t As New Thread(Sub() Serve(Client, Dir)) With {.IsBackground = True}
            t.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As TcpClient, ByVal Dir As String)
        Try
            Using Client
                Dim Reader As New StreamReader(Client.GetStream, Latin1)
                Dim Writer As New StreamWriter(Client.GetStream, Latin1) With {.NewLine = vbCrLf, .AutoFlush = True}
                Dim Recipients As New List(Of String)
                Writer.WriteLine("220 localhost SMTP stand-in")
                Do
                    Dim Line As String = Reader.ReadLine()
                    If Line Is Nothing Then Exit Do
                    Dim Verb As String = Line.Split(" "c)(0).ToUpper
                    Select Case Verb
                        ' EHLO gets a single 250 OK with no extension lines, so neither STARTTLS
                        ' nor AUTH is offered, unlike a real ESMTP server; MAIL is accepted
                        ' without any check of the sender.
                        Case "HELO", "EHLO", "MAIL", "NOOP" : Writer.WriteLine("250 OK")
                        Case "RSET"
                            Recipients.Clear()
                            Writer.WriteLine("250 OK")
                        Case "RCPT"
                            Recipients.Add(Line.Substring(Line.IndexOf(":") + 1).Trim(" "c, "<"c, ">"c))
                            Writer.WriteLine("250 OK")
                        Case "DATA"
                            ' DATA is accepted even when no RCPT came first, where a real server
                            ' refuses it with a 503 or 554 reply.
                            Writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                            Dim Message As New StringBuilder
                            Do
                                Dim l As String = Reader.ReadLine()
                                If l Is Nothing OrElse l = "." Then Exit Do
                                Message.Append(If(l.StartsWith(".."), l.Substring(1), l) & vbCrLf)
                            Loop
                            Dim Name As String = Path.Combine(Dir, "mail-" & Interlocked.Increment(Count) & ".eml")
                            File.WriteAllText(Name, "X-Recipients: " & String.Join(", ", Recipients) & vbCrLf & Message.ToString, Latin1)
                            Console.WriteLine("mail " & Name & " to " & String.Join(", ", Recipients))
                            Recipients.Clear()
                            Writer.WriteLine("250 OK")
                        Case "QUIT"
                            Writer.WriteLine("221 Bye")
                            Exit Do
                        Case Else : Writer.WriteLine("502 Command not implemented")
                    End Select
                Loop
            End Using
        Catch ex As Exception
            Console.WriteLine("error " & ex.Message)
        End Try
    End Sub

End Module
