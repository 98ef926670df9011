Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Namespace TCPsck

    ''' <summary>
    ''' TCP server for the client, AAF and WSS ports. Clients are keyed "ip:port"; data goes out
    ''' as given (callers encrypt), except where an overload takes the key. Events are raised on
    ''' the thread that created the server when it has a SynchronizationContext (the form's),
    ''' else on the socket threads.
    ''' </summary>
    Public Class NetServer

        ''' <summary>
        ''' One entry per accepted connection, created in Accepted and kept in Clients under ID
        ''' until Drop removes it; Authorized starts False and only AuthorizeClient sets it.
        ''' </summary>
        Public Class ListClientsEntry
            Public ID As String = ""
            Public Username As String = ""
            Public RegX As String = ""
            Public TimeStampConnect As DateTime = Now
            Public IPAddress As String = ""
            Public Port As Integer
            Friend Authorized As Boolean = False
            Friend Client As TcpClient
            ''' <summary>
            ''' An 8192-byte receive buffer reused by every BeginRead on this client, so one
            ''' ClientDataReceived carries at most 8192 bytes and a sender's message may arrive
            ''' split over several events.
            ''' </summary>
            Friend Buffer(8191) As Byte
        End Class

        Public Event Listening(ByVal Port As Integer)
        Public Event Closed()
        Public Event ClientConnected(ByVal IPPort As String)
        Public Event ClientDisconnected(ByVal IPPort As String)
        Public Event ClientListChange()
        Public Event ClientDataReceived(ByVal Data As String)

        Private Listener As TcpListener
        Private ReadOnly Clients As New Dictionary(Of String, ListClientsEntry)
        ''' <summary>
        ''' Captured when the server is constructed; on a thread with no context this is Nothing and
        ''' Raise runs handlers inline on the socket threads.
        ''' </summary>
        Private ReadOnly Context As SynchronizationContext = SynchronizationContext.Current

        Public ReadOnly Property Open As Boolean
            Get
                Return Listener IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property ClientCount As Integer
            Get
                SyncLock Clients
                    Return Clients.Count
                End SyncLock
            End Get
        End Property

        ''' <summary>
        ''' A failure to bind or start, for example a port already in use, is swallowed: Listener
        ''' stays Nothing, no Listening event is raised, and callers learn of it only through Open.
        ''' </summary>
        Public Sub Listen(ByVal Port As Integer)
            Try
                Dim l As New TcpListener(Net.IPAddress.Any, Port)
                l.Start()
                Listener = l
                ' The listener itself is the async state, so Accepted keeps accepting on the
                ' listener that started even after the Listener field is cleared.
                l.BeginAcceptTcpClient(AddressOf Accepted, l)
                Raise(Sub() RaiseEvent Listening(Port))
            Catch ex As Exception
                Listener = Nothing
            End Try
        End Sub

        Public Sub Close()
            Dim l As TcpListener = Listener
            ' Clearing the field before Stop makes Open report False at once; Stop makes the
            ' pending EndAcceptTcpClient throw, which ends the accept chain in Accepted.
            Listener = Nothing
            If l IsNot Nothing Then l.Stop()
            ' Closing each client makes its pending read fail, so Received calls Drop, which
            ' removes it and raises ClientDisconnected; the snapshot lets Drop change the
            ' dictionary during this loop.
            For Each c As ListClientsEntry In Snapshot()
                c.Client.Close()
            Next
            Raise(Sub() RaiseEvent Closed())
        End Sub

        Private Sub Accepted(ByVal ar As IAsyncResult)
            Dim l As TcpListener = CType(ar.AsyncState, TcpListener)
            Dim tc As TcpClient
            Try
                tc = l.EndAcceptTcpClient(ar)
                ' Re-arms the accept right away so further connections are taken while this one is
                ' set up; if EndAcceptTcpClient throws, nothing is re-armed and the loop ends.
                l.BeginAcceptTcpClient(AddressOf Accepted, l)
            Catch
                Return
            End Try
            Dim ep As IPEndPoint
            Try
                ep = CType(tc.Client.RemoteEndPoint, IPEndPoint)
            Catch
                ' The peer reset the connection before it was taken.
                tc.Close()
                Return
            End Try
            Dim c As New ListClientsEntry With {.IPAddress = ep.Address.ToString, .Port = ep.Port, .Client = tc}
            c.ID = c.IPAddress & ":" & c.Port
            ' A Write in Send that blocks longer than 5000 ms throws, and the client is then
            ' dropped.
            tc.SendTimeout = 5000
            SyncLock Clients
                ' Assigning through the indexer replaces an entry with the same ID instead of
                ' throwing.
                Clients(c.ID) = c
            End SyncLock
            ' Both events go in one action so ClientConnected always comes before its
            ' ClientListChange.
            Raise(Sub()
                      RaiseEvent ClientConnected(c.ID)
                      RaiseEvent ClientListChange()
                  End Sub)
            Try
                ' The client is in the dictionary and announced before its first read starts;
                ' later reads are chained from Received.
                tc.GetStream.BeginRead(c.Buffer, 0, c.Buffer.Length, AddressOf Received, c)
            Catch
                Drop(c)
            End Try
        End Sub

        Private Sub Received(ByVal ar As IAsyncResult)
            Dim c As ListClientsEntry = CType(ar.AsyncState, ListClientsEntry)
            Try
                ' EndRead returns 0 when the peer closes normally; that case and any exception
                ' fall through to Drop.
                Dim n As Integer = c.Client.GetStream.EndRead(ar)
                If n > 0 Then
                    ' The text is built before posting because the next BeginRead reuses Buffer
                    ' and could overwrite it before a posted handler runs.
                    Dim Data As String = c.ID & ">" & System.Text.Encoding.Default.GetString(c.Buffer, 0, n)
                    Raise(Sub() RaiseEvent ClientDataReceived(Data))
                    c.Client.GetStream.BeginRead(c.Buffer, 0, c.Buffer.Length, AddressOf Received, c)
                    Return
                End If
            Catch
            End Try
            Drop(c)
        End Sub

        Private Sub Drop(ByVal c As ListClientsEntry)
            SyncLock Clients
                ' Remove returns False when the client is already gone, so a read failure and a
                ' send failure on the same client close it and announce it only once.
                If Not Clients.Remove(c.ID) Then Return
            End SyncLock
            c.Client.Close()
            Raise(Sub()
                      RaiseEvent ClientDisconnected(c.ID)
                      RaiseEvent ClientListChange()
                  End Sub)
        End Sub

        ''' <summary>
        ''' With a context, Post queues the handlers and returns at once; without one they run here,
        ''' and a handler exception raised from Received is caught there and drops that client.
        ''' </summary>
        Private Sub Raise(ByVal Handler As Action)
            If Context Is Nothing Then
                Handler()
            Else
                Context.Post(Sub(state) Handler(), Nothing)
            End If
        End Sub

        Private Function Snapshot() As List(Of ListClientsEntry)
            SyncLock Clients
                ' A copy, so callers iterate without holding the lock while sends and drops change
                ' the dictionary.
                Return New List(Of ListClientsEntry)(Clients.Values)
            End SyncLock
        End Function

        Private Function Find(ByVal IPPort As String) As ListClientsEntry
            SyncLock Clients
                If Clients.ContainsKey(IPPort) Then Return Clients(IPPort)
            End SyncLock
            Return Nothing
        End Function

        Private Sub Send(ByVal c As ListClientsEntry, ByVal Data As String)
            Try
                Dim b() As Byte = System.Text.Encoding.Default.GetBytes(Data)
                ' Locking the entry serializes writes from different threads so two messages'
                ' bytes never interleave on one client.
                SyncLock c
                    c.Client.GetStream.Write(b, 0, b.Length)
                End SyncLock
            Catch
                ' Any write failure, including the 5-second send timeout, drops the client.
                Drop(c)
            End Try
        End Sub

        Public Function ListClients() As ArrayList
            Return New ArrayList(Snapshot())
        End Function

        Public Sub SendToClient_byIPPort(ByVal IPPort As String, ByVal Data As String, Optional ByVal AuthorizedOnly As Boolean = False)
            Dim c As ListClientsEntry = Find(IPPort)
            ' An unknown IPPort is ignored; with AuthorizedOnly False the client gets the data
            ' whether authorized or not.
            If c IsNot Nothing AndAlso (c.Authorized Or Not AuthorizedOnly) Then Send(c, Data)
        End Sub

        Public Sub AuthorizeClient(ByVal IPPort As String, ByVal Username As String)
            Dim c As ListClientsEntry = Find(IPPort)
            If c Is Nothing Then Return
            c.Authorized = True
            c.Username = Username
        End Sub

        ''' <summary>
        ''' Closes the client; what was sent to it before has already been written.
        ''' </summary>
        Public Sub KickClientIPPort(ByVal IPPort As String)
            Dim c As ListClientsEntry = Find(IPPort)
            If c Is Nothing Then Return
            Try
                ' Shuts the socket down before Drop closes it; the Catch covers a socket that is
                ' already closed.
                c.Client.Client.Shutdown(SocketShutdown.Both)
            Catch
            End Try
            Drop(c)
        End Sub

        Public Sub SetClientRegEx(ByVal IPPort As String, ByVal ID As String, ByVal RegX As String)
            Dim c As ListClientsEntry = Find(IPPort)
            If c Is Nothing Then Return
            ' Username is overwritten with ID here; RegX becomes the pattern
            ' SendToAllClientsFiltered matches against.
            c.Username = ID
            c.RegX = RegX
        End Sub

        Public Sub SendToAllClients(ByVal Data As String)
            For Each c As ListClientsEntry In Snapshot()
                Send(c, Data)
            Next
        End Sub

        Public Sub SendToAllClients(ByVal Data As String, ByVal AuthorizedOnly As Boolean, ByVal Key As String)
            For Each c As ListClientsEntry In Snapshot()
                ' Encrypt runs once for each recipient that qualifies.
                If c.Authorized Or Not AuthorizedOnly Then Send(c, Encrypt(Data, Key))
            Next
        End Sub

        Public Sub SendToAllClients(ByVal Data As String, ByVal Grp As String, ByVal Key As String, ByVal MsgType As Integer, ByVal UserTyp As Integer, ByVal ExcludeIPPort As String)
            SendToGroups(Data, Key, MsgType, UserTyp, ExcludeIPPort, Function(u) u(Grp))
        End Sub

        Public Sub SendToAllClients(ByVal Data As String, ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String, ByVal Key As String, ByVal MsgType As Integer, ByVal UserTyp As Integer)
            ' ExcludeIPPort is empty here, and no ID is empty since each holds "ip:port", so no
            ' client is excluded.
            SendToGroups(Data, Key, MsgType, UserTyp, "", Function(u) u(GrPri, GrRW, GrRO))
        End Sub

        ''' <summary>
        ''' Sends to each authorized client whose user has at least level 1 by Level; UserTyp 3
        ''' limits it to server accounts. MsgType 3 lines end in a level field that carries the
        ''' recipient's own level.
        ''' </summary>
        Private Sub SendToGroups(ByVal Data As String, ByVal Key As String, ByVal MsgType As Integer, ByVal UserTyp As Integer, ByVal ExcludeIPPort As String, ByVal Level As Func(Of EDokuUserClass, Integer))
            For Each c As ListClientsEntry In Snapshot()
                If Not c.Authorized Or c.ID = ExcludeIPPort Then Continue For
                Dim u As EDokuUserClass = GetUser(c.Username, True)
                Dim lvl As Integer = Level(u)
                ' Or and And do not short-circuit, so both tests are evaluated for each client; a
                ' level below 1 skips it.
                If lvl < 1 Or (UserTyp = 3 And u.Typ <> 3) Then Continue For
                Dim line As String = Data
                If MsgType = 3 Then
                    Dim body As String = Data.TrimEnd(vbCr, vbLf)
                    ' With a one-character Delimiter ";", level 2 and Data "A;B;0" + CRLF: body is
                    ' "A;B;0", the cut keeps "A;B;", the level is appended and the line ending
                    ' restored, giving "A;B;2" + CRLF. Without any Delimiter, LastIndexOf gives -1
                    ' and only the level and the line ending remain.
                    line = body.Substring(0, body.LastIndexOf(Delimiter) + 1) & lvl.ToString & Data.Substring(body.Length)
                End If
                Send(c, Encrypt(line, Key))
            Next
        End Sub

        Public Sub SendToAllClientsFiltered(ByVal Data As String, ByVal FMS As String)
            For Each c As ListClientsEntry In Snapshot()
                Try
                    ' FMS is the input and the client's RegX the pattern; a pattern that fails to
                    ' parse throws and is skipped for that client, so the loop continues. Data
                    ' goes out as given to authorized and unauthorized clients alike.
                    If System.Text.RegularExpressions.Regex.IsMatch(FMS, c.RegX) Then Send(c, Data)
                Catch
                End Try
            Next
        End Sub

    End Class

End Namespace
