Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

''' <summary>
''' A program of this repository (the server or the stand-ins of stubs/) run under Mono, with
''' its output collected and its standard input open.
''' </summary>
Public Class ChildProcess
    Implements IDisposable

    Public Shared ReadOnly Latin1 As Encoding = Encoding.GetEncoding(1252)
    Public ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "eva" & Guid.NewGuid.ToString("N"))
    Protected Proc As Process
    Protected ReadOnly Output As New StringBuilder
    ''' <summary>Environment variables for the process, beside the locale and MONO_IOMAP.</summary>
    Public ReadOnly Env As New Dictionary(Of String, String)

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>Starts a stand-in: mono stubs.exe Args.</summary>
    Public Sub New(ByVal Args As String)
        Me.New()
        Launch("stubs.exe", Args)
    End Sub

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Protected Sub Launch(ByVal Exe As String, ByVal Args As String)
        Exe = Path.Combine(Path.GetDirectoryName(GetType(ChildProcess).Assembly.Location), Exe)
        Dim psi As New ProcessStartInfo("mono", """" & Exe & """ " & Args) With {.WorkingDirectory = Dir, .UseShellExecute = False,
            .RedirectStandardOutput = True, .RedirectStandardError = True, .RedirectStandardInput = True}
        psi.EnvironmentVariables("LANG") = "de_DE.ISO-8859-1"
        psi.EnvironmentVariables("MONO_IOMAP") = "all"
        For Each v In Env
            psi.EnvironmentVariables(v.Key) = v.Value
        Next
        Output.Clear()
        Proc = New Process With {.StartInfo = psi}
        AddHandler Proc.OutputDataReceived, Sub(o, e) AddOutput(e.Data)
        AddHandler Proc.ErrorDataReceived, Sub(o, e) AddOutput(e.Data)
        Proc.Start()
        Proc.BeginOutputReadLine()
        Proc.BeginErrorReadLine()
    End Sub

    Private Sub AddOutput(ByVal Line As String)
        SyncLock Output
            Output.Append(Line & vbLf)
        End SyncLock
    End Sub

    Public ReadOnly Property Printed As String
        Get
            SyncLock Output
                Return Output.ToString
            End SyncLock
        End Get
    End Property

    ''' <summary>Asserts that the process prints Text.</summary>
    Public Sub ExpectOutput(ByVal Text As String, Optional ByVal Seconds As Integer = 30)
        If Not WaitFor(Function() Printed.Contains(Text), Seconds) Then Throw New Xunit.Sdk.XunitException("no output " & Text & " in: " & Printed)
    End Sub

    ''' <summary>Writes a line to the process's standard input.</summary>
    Public Sub Send(ByVal Line As String)
        Proc.StandardInput.WriteLine(Line)
        Proc.StandardInput.Flush()
    End Sub

    Public Sub WriteFile(ByVal Name As String, ByVal Content As String)
        Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Dir, Name)))
        File.WriteAllText(Path.Combine(Dir, Name), Content.Replace(vbLf, vbCrLf).Replace(vbCr & vbCrLf, vbCrLf), Latin1)
    End Sub

    Public Function ReadFile(ByVal Name As String) As String
        Return File.ReadAllText(Path.Combine(Dir, Name), Latin1)
    End Function

    Public Sub [Stop]()
        If Proc IsNot Nothing AndAlso Not Proc.HasExited Then
            Proc.Kill()
            Proc.WaitForExit(10000)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
        Try
            If Environment.GetEnvironmentVariable("EVA_KEEP") Is Nothing Then Directory.Delete(Dir, True)
        Catch
        End Try
    End Sub

    ''' <summary>Polls Condition until it holds or Seconds have passed.</summary>
    Public Shared Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 20) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do
            Try
                If Condition() Then Return True
            Catch
            End Try
            If Now > Until Then Return False
            Thread.Sleep(200)
        Loop
    End Function
End Class

''' <summary>
''' The built program, started as the README does in a temporary folder with its own config.
''' </summary>
Public Class ServerProcess
    Inherits ChildProcess

    Public Sub New(ByVal Config As String)
        WriteFile("server.cfg", Config)
    End Sub

    ''' <summary>
    ''' Starts the program and waits until Port accepts connections. Mono now and then fails
    ''' to open the display at the start; the program is then started again.
    ''' </summary>
    Public Sub Start(ByVal Port As Integer)
        For Attempt As Integer = 1 To 3
            Launch("EVAServer.exe", "/nowarn server.cfg")
            Dim Until As Date = Now.AddSeconds(90)
            Do
                Try
                    Using c As New TcpClient("127.0.0.1", Port)
                    End Using
                    Return
                Catch ex As SocketException
                    ' Waiting without a limit reads the exited program's output to its end.
                    If Proc.HasExited Then Proc.WaitForExit()
                    If Proc.HasExited And Printed.Contains("Could not open display") And Attempt < 3 Then Exit Do
                    If Proc.HasExited Or Now > Until Then Throw New Exception("program did not listen on " & Port & ": " & Printed)
                    Thread.Sleep(300)
                End Try
            Loop
        Next
    End Sub
End Class

''' <summary>
''' A client of the line protocol: each line is Encrypt(line, key) ended with CRLF.
''' </summary>
Public Class LineClient
    Implements IDisposable

    Private ReadOnly Tcp As TcpClient
    Private ReadOnly Key As String
    Private ReadOnly Reader As StreamReader
    Public ReadOnly Lines As New List(Of String)

    Public Sub New(ByVal Port As Integer, ByVal Key As String)
        Me.Key = Key
        Tcp = New TcpClient("127.0.0.1", Port)
        Reader = New StreamReader(Tcp.GetStream, ChildProcess.Latin1)
        Dim t As New Thread(AddressOf ReadLoop) With {.IsBackground = True}
        t.Start()
    End Sub

    Private Sub ReadLoop()
        Try
            Do
                Dim l As String = Reader.ReadLine()
                If l Is Nothing Then Exit Do
                If l = "" Then Continue Do
                SyncLock Lines
                    Lines.Add(If(Key = "" Or l.StartsWith("UNAUTHORIZED") Or l.StartsWith("MAXCONN"), l, EVA_Server.ModGlobals.Decrypt(l, Key)))
                End SyncLock
            Loop
        Catch
        End Try
        SyncLock Lines
            Lines.Add("<closed>")
        End SyncLock
    End Sub

    Public Sub Send(ByVal Line As String)
        Dim b() As Byte = ChildProcess.Latin1.GetBytes(If(Key = "", Line, EVA_Server.ModGlobals.Encrypt(Line, Key)) & vbCrLf)
        Tcp.GetStream.Write(b, 0, b.Length)
    End Sub

    ''' <summary>Waits for a received line that contains Text and returns it, or Nothing.</summary>
    Public Function WaitLine(ByVal Text As String, Optional ByVal Seconds As Integer = 20) As String
        Dim Found As String = Nothing
        ServerProcess.WaitFor(Function()
                                  SyncLock Lines
                                      Found = Lines.FirstOrDefault(Function(l) l.Contains(Text))
                                  End SyncLock
                                  Return Found IsNot Nothing
                              End Function, Seconds)
        Return Found
    End Function

    ''' <summary>Asserts that a line with Text arrives, and returns it.</summary>
    Public Function Expect(ByVal Text As String, Optional ByVal Seconds As Integer = 20) As String
        Expect = WaitLine(Text, Seconds)
        If Expect Is Nothing Then
            SyncLock Lines
                Throw New Xunit.Sdk.XunitException("no line with " & Text & " in: " & String.Join(" / ", Lines))
            End SyncLock
        End If
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Tcp.Close()
    End Sub
End Class
