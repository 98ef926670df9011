''' <summary>
''' Stand-ins for the outside programs and servers the EVA server talks to, one mode each:
''' mono stubs.exe MODE PORT [ARGS]. Each mode relays what its caller gives it.
''' </summary>
Module Program

    Public ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)

    Function Main(ByVal Args() As String) As Integer
        If Args.Length < 2 Then
            Console.Error.WriteLine("usage: stubs.exe fms|tetra|ws PORT [FILE] [PFX [PASSWORD]] | web PORT DATADIR [PFX [PASSWORD]] | smtp PORT DIR")
            Return 2
        End If
        Dim Port As Integer = CInt(Args(1))
        Dim Rest() As String = Args.Skip(2).ToArray
        Select Case Args(0).ToLower
            Case "fms" : FmsDecoder.Run(Port, Rest)
            Case "tetra", "ws" : WebSocketServer.Run(Port, Rest)
            Case "web" : WebServer.Run(Port, Rest)
            Case "smtp" : SmtpServer.Run(Port, Rest)
            Case Else
                Console.Error.WriteLine("unknown mode " & Args(0))
                Return 2
        End Select
        Return 0
    End Function

    ''' <summary>The lines to send: those of the file named in Rest, else standard input.</summary>
    Public Iterator Function InputLines(ByVal Rest() As String) As IEnumerable(Of String)
        Dim Reader As TextReader = If(Rest.Length > 0, New StreamReader(Rest(0), Latin1), Console.In)
        Do
            Dim l As String = Reader.ReadLine()
            If l Is Nothing Then Exit Do
            Yield l
        Loop
    End Function

    ''' <summary>Prints each line the peer sends until it closes.</summary>
    Public Sub PrintLines(ByVal Stream As Stream, ByVal Prefix As String)
        Dim t As New Thread(Sub()
                                Try
                                    Dim r As New StreamReader(Stream, Latin1)
                                    Do
                                        Dim l As String = r.ReadLine()
                                        If l Is Nothing Then Exit Do
                                        Console.WriteLine(Prefix & l)
                                    Loop
                                Catch
                                End Try
                                Console.WriteLine(Prefix & "<closed>")
                            End Sub) With {.IsBackground = True}
        t.Start()
    End Sub

    ''' <summary>Count bytes of the stream; throws at its end.</summary>
    Public Function ReadBytes(ByVal Stream As Stream, ByVal Count As Integer) As Byte()
        Dim Buffer(Count - 1) As Byte
        Dim Done As Integer = 0
        Do While Done < Count
            Dim n As Integer = Stream.Read(Buffer, Done, Count - Done)
            If n <= 0 Then Throw New EndOfStreamException()
            Done += n
        Loop
        Return Buffer
    End Function

    ''' <summary>The request line and header lines, up to the empty line.</summary>
    Public Function ReadHead(ByVal Stream As Stream) As List(Of String)
        Dim Lines As New List(Of String)
        Dim Sb As New StringBuilder
        Do
            Dim b As Integer = Stream.ReadByte()
            If b < 0 Then Throw New EndOfStreamException()
            If b <> 10 Then
                Sb.Append(ChrW(b))
                Continue Do
            End If
            Dim l As String = Sb.ToString.TrimEnd(ChrW(13))
            Sb.Clear()
            If l = "" Then Return Lines
            Lines.Add(l)
        Loop
    End Function

End Module
