''' <summary>
''' Stand-in for the FMS decoder program whose server the EVA server's FMS link connects to
''' (FMSSERVERADR/PORT). It takes one client, prints what the client sends (its PASS: line),
''' and sends the client each given line (a tab-separated FMSTlg telegram or a #![]!# line)
''' with CRLF.
''' </summary>
Module FmsDecoder

    Sub Run(ByVal Port As Integer, ByVal Rest() As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, Port)
        Listener.Start()
        Console.WriteLine("listening " & Port)
        Using Client As TcpClient = Listener.AcceptTcpClient()
            Dim Stream As NetworkStream = Client.GetStream()
            PrintLines(Stream, "")
            Console.WriteLine("connected")
            For Each l As String In InputLines(Rest)
                Dim b() As Byte = Latin1.GetBytes(l & vbCrLf)
                Stream.Write(b, 0, b.Length)
            Next
            Thread.Sleep(Timeout.Infinite)
        End Using
    End Sub

End Module
