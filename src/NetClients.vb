' Holds plain data classes for a server link and for message envelopes, a WebClient subclass, a
' TLS TCP client and a flags enum. The TLS client follows a fixed path: Connect or ConnectSync
' only starts the TCP connect, and ConnectCallback then runs the TLS handshake, starts reading and
' raises Connected. After that, ReadClientStream and DataReceived form a loop: each finished read
' raises ReceivedData and then queues the next read into the one shared buffer. Outgoing data goes
' from SendData or SendDataByte into a concurrent queue, and the sendingData flag lets only one
' caller drain that queue at a time.
Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Microsoft.Win32

''' <summary>
''' Groups connection settings, credentials, token state, statistics and group strings for one
''' server link. None of its fields hold behaviour.
''' </summary>
Public Class WSSClClass
    Public Active As Integer = 0

    Public ServerAdr As String = ""
    Public ServerPort As Integer = 80
    Public FileName As String = "/ws"
    Public User As String = ""
    Public Password As String = ""

    'Fu sendet Zugangsdaten
    Public NeedToSendAuth As Boolean = False

    'Fl kennt schon den Token
    Public JWT As String = ""
    ''' <summary>
    ''' Like the other date fields here, this starts at a fixed past value rather than
    ''' Date.MinValue, so an unset time is still a normal date that compares as old.
    ''' </summary>
    Public JWTvalid As New Date(2000, 1, 1)

    'statistiken
    Public ConnectionStart As New Date(2000, 1, 1)
    Public LastData As New Date(2000, 1, 1)
    Public DataCount As Integer = 0

    'aus CAO bekannt
    Public GrPRI As String = ""
    Public GrRW As String = ""
    Public GrRO As String = ""
    Public FeuerSoftwareKey As String = ""

    Public StatusText As String = ""

End Class

''' <summary>
''' Settings for one sub-organization, held as plain strings with no parsing in this class.
''' </summary>
Public Class WDX3suborg
    Public Name As String = ""
    Public Master As String = ""
    Public Wachen As String = ""
    Public EMNamen As String = ""
    Public EMNameStartsWith As String = "XXXX"
    Public Massnahmen As String = ""
    Public GruppePRI As String = ""
    Public GruppenRW As String = ""
    Public GruppenRO As String = ""
    Public FeuerSoftwareKey As String = ""
    Public FeuerSoftwareRIC As String = ""
    Public TGRbotID As String = ""
    Public TGRchatID As String = ""
End Class

''' <summary>
''' The four WDX3_root_* classes have the same envelope fields (type, topic, receiver) and differ
''' only in the class used for data.
''' </summary>
Public Class WDX3_root_EM
    Public type As String
    Public topic As String
    Public receiver As String
    Public data As WDX3_EM
End Class

Public Class WDX3_root_Msg
    Public type As String
    Public topic As String
    Public receiver As String
    Public data As WDX3_Msg
End Class

Public Class WDX3_root_Einsatz
    Public type As String
    Public topic As String
    Public receiver As String
    Public data As WDX3_Einsatz
End Class

Public Class WDX3_root_Massnahme
    Public type As String
    Public topic As String
    Public receiver As String
    Public data As WDX3_Massnahme
End Class

''' <summary>
''' Field names are lowercase with underscores, unlike the rest of the file; renaming them changes
''' the member names that any name-based mapping relies on.
''' </summary>
Public Class WDX3_Msg
    Public id As String = ""
    Public einsatz_id As String = ""
    Public einsatzmittel_id As String = ""
    Public message_text As String = ""
    Public timestamp As String = ""
    Public timestamp_unix As Integer = 0
    Public absender As String = ""
    Public intern As Boolean = False
    ''' <summary>
    ''' Nothing assigned to a Double gives 0.0, so an unset coordinate reads as 0 and looks the same
    ''' as a real zero latitude or longitude.
    ''' </summary>
    Public message_latitude As Double = Nothing
    Public message_longitude As Double = Nothing
End Class

''' <summary>
''' Carries a position and a radio state, each with a text timestamp and a separate Integer
''' Unix-seconds copy.
''' </summary>
Public Class WDX3_EM
    Public operational_resource_id As String = ""
    Public operational_resource_name As String = ""
    Public position_latitude As Double = Nothing
    Public position_longitude As Double = Nothing
    Public position_timestamp As String = ""
    Public position_timestamp_unix As Integer = 0
    Public radio_state As String = ""
    Public radio_state_timestamp As String = ""
    Public radio_state_timestamp_unix As Integer = 0
    Public wache As String = ""
    Public typ As String = ""
    Public operation_id As String = ""
    Public assigned As Boolean = False
    Public alerted As Boolean = False
End Class

Public Class WDX3_Massnahme
    Public id As String = ""
    Public name As String = ""
    Public einsatz_id As String = ""
    Public alarmierung_timestamp As String = ""
    Public alarmierung_timestamp_unix As Integer = 0
    Public device_id As String = ""
End Class


''' <summary>
''' Holds the incident data for an Einsatz: keywords, caller, location and destination (each with
''' plain, reported and approach coordinates, all 0.0 when unset), timestamps and signal flags.
''' </summary>
Public Class WDX3_Einsatz
    Public cobra_id As String = ""
    Public lst_ref As String = ""
    Public stichwort_id As String = ""
    Public stichwort_text As String = ""
    Public stichwort_id_2 As String = ""
    Public stichwort_text_2 As String = ""
    Public eskalation As String = ""
    Public meldender_name As String = ""
    Public meldender_telefon As String = ""
    Public einsatzort_ort As String = ""
    Public einsatzort_ortsteil As String = ""
    Public einsatzort_strasse As String = ""
    Public einsatzort_hausnummer As String = ""
    Public einsatzort_objekt As String = ""
    Public einsatzort_latitude As Double = Nothing
    Public einsatzort_longitude As Double = Nothing
    Public einsatzort_reported_latitude As Double = Nothing
    Public einsatzort_reported_longitude As Double = Nothing
    Public einsatzort_anfahrt_latitude As Double = Nothing
    Public einsatzort_anfahrt_longitude As Double = Nothing
    Public einsatzort_extended_info_text As String = ""
    Public einsatzort_extended_text As String = ""
    Public einsatzort_extended_plan As String = ""
    Public einsatzort_extended_gefahr As String = ""
    Public einsatzort_extended_zugangsstrasse As String = ""
    Public einsatzort_extended_alarm_number As String = ""
    Public einsatzort_zusatzinformationen As String = ""
    Public einsatzort_zusatzinformationen_2 As String = ""
    Public zielort_ort As String = ""
    Public zielort_ortsteil As String = ""
    Public zielort_strasse As String = ""
    Public zielort_hausnummer As String = ""
    Public zielort_objekt As String = ""
    Public zielort_latitude As Double = Nothing
    Public zielort_longitude As Double = Nothing
    Public zielort_reported_latitude As Double = Nothing
    Public zielort_reported_longitude As Double = Nothing
    Public zielort_anfahrt_latitude As Double = Nothing
    Public zielort_anfahrt_longitude As Double = Nothing
    Public zielort_extended_info_text As String = ""
    Public zielort_extended_text As String = ""
    Public zielort_extended_plan As String = ""
    Public zielort_extended_gefahr As String = ""
    Public zielort_extended_zugangsstrasse As String = ""
    Public zielort_extended_alarm_number As String = ""
    Public alarmierung_timestamp As String = ""
    Public alarmierung_timestamp_unix As Integer = 0
    Public einsatzbeginn_timestamp As String = ""
    Public einsatzbeginn_timestamp_unix As Integer = 0
    Public einsatzende_timestamp As String = ""
    Public einsatzende_timestamp_unix As Integer = 0
    ''' <summary>
    ''' Nothing assigned to a Boolean gives False, so an unset signal flag reads the same as an
    ''' explicit False.
    ''' </summary>
    Public sondersignal As Boolean = Nothing
    Public sondersignal_zielort As Boolean = Nothing
    Public zusatzinformation As String = ""
    Public rueckruf_nummer As String = ""
End Class



''' <summary>
''' Adds settings to WebClient that the base class does not expose, and applies them to each request
''' it creates through GetWebRequest.
''' </summary>
Public Class CGWebClient
    Inherits WebClient
    Private cookieContainerprv As New CookieContainer
    ''' <summary>
    ''' The version is joined as Major &amp; Minor &amp; "." &amp; Build with no dot between the
    ''' first two numbers; for example, application version 1.2.3 gives "Firefox/12.3".
    ''' </summary>
    Private userAgentprv As String =
                "Mozilla/5.0 (Windows NT 10.0; WOW64; rv:51.1) Gecko/20100101 Firefox/" &
                My.Application.Info.Version.Major.ToString & My.Application.Info.Version.Minor.ToString & "." & My.Application.Info.Version.Build.ToString
    ''' <summary>
    ''' -1 is HttpWebRequest's infinite timeout, so requests wait with no limit until Timeout is
    ''' set.
    ''' </summary>
    Private timeoutprv As Integer = -1
    Property CookieContainer As CookieContainer
        Get
            Return cookieContainerprv
        End Get
        Set(value As CookieContainer)
            cookieContainerprv = value
        End Set
    End Property

    Property UserAgent As String
        Get
            Return userAgentprv
        End Get
        Set(value As String)
            userAgentprv = value
        End Set
    End Property

    Property Timeout As Integer
        Get
            Return timeoutprv
        End Get
        Set(value As Integer)
            timeoutprv = value
        End Set
    End Property

    ''' <summary>
    ''' Runs once per request made by the inherited download and upload methods, so any change to
    ''' these properties takes effect on the next request.
    ''' </summary>
    Protected Overrides Function GetWebRequest(ByVal Address As Uri) As WebRequest
        ' The cast needs an HttpWebRequest, so only http and https addresses work; other schemes
        ' give other request types and the cast throws.
        Dim request As HttpWebRequest = CType(MyBase.GetWebRequest(Address), HttpWebRequest)
        request.CookieContainer = cookieContainerprv
        request.UserAgent = userAgentprv
        request.Timeout = timeoutprv
        request.Accept = AcceptType
        ' A ServicePoint is shared by every request to the same host, so these two limits apply to
        ' all connections to that host, not only to this client.
        request.ServicePoint.ConnectionLimit = 32
        request.ServicePoint.ReceiveBufferSize = 32768
        request.KeepAlive = KeepAlive
        Return request
    End Function

    Public PicX As Integer
    Public PicY As Integer
    Public Filename As String = ""
    Public Tile As String = ""
    Public URLorg As String = ""
    Public RetryCnt As Integer = 0
    Public OvlNum As Integer = -1
    Public AcceptType As String = ""
    Public KeepAlive As Boolean = False

End Class

''' <summary>
''' TLS client over TcpClient. It reports state only through events and the IsConnected flag, and it
''' uses one 32768-byte receive buffer that a single pending read owns at a time.
''' </summary>
Public Class TCPClientSSL

    ' TCP/IP Client    
    Private Client As TcpClient
    ' Network Stream
    Private ClientStream As NetworkStream
    ' Network SSL Stream
    Public sslStream As SslStream = Nothing
    'remote host
    Private RemoteHost As String = ""
    ' buffer
    Private byteResponse(32767) As Byte
    ' Connection Status
    Public IsConnected As Boolean = False

    Public WebSocketStarted As Boolean = False

    'write to stream queue
    Public writePendingData As New System.Collections.Concurrent.ConcurrentQueue(Of Byte())
    'data are writing flag
    Public sendingData As Boolean = False

    Public Event Connected(ByVal IP As String, ByVal Port As Integer)
    Public Event Disconnected(ByVal Why As String)
    Public Event ReceivedData(ByVal Data As String)
    Public Event ReceivedDataByte(ByVal bData As Byte())

    ''' <summary>
    ''' Выполняет асинхронное подключение к серверу
    ''' </summary>
    ''' <param name="IP">IP адресс</param>
    ''' <param name="Port">Порт</param>
    Public Async Sub Connect(ByVal IP As String, ByVal Port As Integer)
        ' Any exception, including one thrown inside Task.Run and surfaced by Await, becomes a
        ' Disconnected event instead of reaching the caller of this Async Sub.
        Try
            ' Stored for ConnectCallback, which passes it to the handshake; only TLS 1.1 and 1.2
            ' are offered.
            m_sslProtocols = System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls11
            Client = New TcpClient

            ' This timeout limits the blocking handshake in ConnectCallback, which resets it to 0
            ' afterwards.
            Client.ReceiveTimeout = 3550
            Client.SendTimeout = 4000
            Client.NoDelay = True

            Client.ReceiveBufferSize = 131070
            Client.SendBufferSize = 131070

            RemoteHost = IP

            ' Task.Run only starts BeginConnect, so the Await ends once the connect is under way;
            ' the outcome arrives later through ConnectCallback as a Connected or Disconnected
            ' event.
            Await Task.Run(
                Sub()
                    Client.BeginConnect(IP, Port, New AsyncCallback(AddressOf ConnectCallback), Client)
                End Sub)

        Catch ex As Exception
            IsConnected = False
            Try
                RaiseEvent Disconnected(ex.Message)
            Catch
            End Try
        End Try
    End Sub
    ''' <summary>
    ''' Same setup as Connect, but BeginConnect is called on the caller's thread.
    ''' </summary>
    Public Function ConnectSync(ByVal IP As String, ByVal Port As Integer) As Boolean
        Try

            m_sslProtocols = System.Security.Authentication.SslProtocols.Tls12 Or System.Security.Authentication.SslProtocols.Tls11
            Client = New TcpClient

            Client.ReceiveTimeout = 3550
            Client.SendTimeout = 4000
            Client.NoDelay = True

            Client.ReceiveBufferSize = 131070
            Client.SendBufferSize = 131070

            RemoteHost = IP

            Client.BeginConnect(IP, Port, New AsyncCallback(AddressOf ConnectCallback), Client)

            ' True means only that the connect was started; a refused connection or failed
            ' handshake shows up afterwards as Disconnected.
            Return True

        Catch ex As Exception
            IsConnected = False
            Try
                RaiseEvent Disconnected(ex.Message)
            Catch
            End Try

            Return False
        End Try
    End Function


    ''' <summary>
    ''' метод обратного вызова, который вызывается во время подключения к серверу
    ''' </summary>
    ''' <param name="ar"></param>
    Private Sub ConnectCallback(ByVal ar As IAsyncResult)
        ' The TcpClient passed as state to BeginConnect, so failure cleanup closes that exact
        ' instance.
        Dim tcpClient As TcpClient = CType(ar.AsyncState, TcpClient)
        Try

            ' Throws if the TCP connect failed, which sends control to the Catch block and skips
            ' the handshake.
            tcpClient.EndConnect(ar)

            ClientStream = tcpClient.GetStream()

            ' Read the  Stream 
            Dim leaveInnerStreamOpen = False
            ' With leaveInnerStreamOpen False, closing sslStream also closes the network stream
            ' below it.
            sslStream = New SslStream(Me.Client.GetStream(), leaveInnerStreamOpen)

            ' Synchronous handshake on the callback thread. RemoteHost is the name checked against
            ' the server certificate, no client certificate is sent, and revocation is not
            ' checked; a rejected certificate throws into the Catch block.
            sslStream.AuthenticateAsClient(Me.RemoteHost, Nothing, m_sslProtocols, False)
            ' Under Mono the receive timeout also bounds the BeginRead loop and would drop an idle
            ' link, so it holds for the handshake only.
            tcpClient.ReceiveTimeout = 0

            ' Reading starts before IsConnected is set and Connected is raised, so a ReceivedData
            ' event may arrive before the Connected handler runs.
            ReadClientStream()

            IsConnected = True
            RaiseEvent Connected(CType(tcpClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString,
                                CType(tcpClient.Client.RemoteEndPoint, IPEndPoint).Port)

        Catch ex As Exception
            IsConnected = False
            Try
                RaiseEvent Disconnected(ex.Message)
            Catch
            End Try
            tcpClient.Close()
            tcpClient = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Отключение от сервера, закрытие потоков программно
    ''' </summary>
    Public Sub Disconnect()
        ' Closes in order: TLS stream, network stream, socket. Any pending BeginRead then ends and
        ' DataReceived can raise a second Disconnected after this one.
        Try
            If Not ClientStream Is Nothing Then
                If Not sslStream Is Nothing Then
                    sslStream.Close()
                End If
                ClientStream.Close()
                ClientStream = Nothing
            End If

            If Not IsNothing(Client) Then
                Client.Close()
            End If

            ' Cleared before the event so that Disconnected handlers already see the closed state.
            IsConnected = False

            Try
                ' Выбрасываем событие, что мы отключились 
                RaiseEvent Disconnected("forced to")
            Catch
            End Try

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Процедура чтения, запускает асинхронное чтение из потока 
    ''' </summary>
    Private Sub ReadClientStream()
        ' Starts exactly one read. The next one is queued only at the end of DataReceived, so
        ' byteResponse is never written while a handler is still reading it.
        If Not IsNothing(sslStream) Then
            If sslStream.CanRead Then
                Try
                    ' If BeginRead throws here, no read is pending and the loop stops without
                    ' raising any event.
                    sslStream.BeginRead(byteResponse, 0, byteResponse.Length, AddressOf DataReceived, sslStream)
                Catch ex As Exception
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Событие, вызываемое при получении данных
    ''' </summary>
    ''' <param name="ar"></param>
    Private Sub DataReceived(ByVal ar As IAsyncResult)
        ' A result of 0 bytes means the remote end closed the connection. Any other count is
        ' decoded and passed on, and then the next read is started.
        Try

            If (Not IsNothing(ar)) And (Not IsNothing(sslStream)) Then
                'Проверяем можем ли мы прочитать данные из потока 
                Dim bytesRead As Integer
                If sslStream.CanRead Then
                    'получаем строку ответа если данные получены
                    bytesRead = sslStream.EndRead(ar)
                Else
                    bytesRead = 0
                End If
                ' Covers both a clean remote close and a stream that can no longer read; the read
                ' loop ends here and no new read is queued.
                If bytesRead = 0 Then
                    ' If we get 0 bytes we have disconnected
                    If Not IsNothing(sslStream) Then
                        sslStream.Close()
                    End If
                    sslStream = Nothing
                    Client.Close()
                    IsConnected = False

                    RaiseEvent Disconnected("0 bytes received")

                Else
                    ' A chunk holds at most 32768 bytes, so a longer message arrives as several
                    ' ReceivedData events, each decoded on its own.
                    Try
                        'при подключении сбрасываем статус отключенного клиента 
                        IsConnected = True

                        'convert to string 
                        Dim strResponse As String = System.Text.Encoding.Default.GetString(byteResponse, 0, bytesRead)


                        ' Only the exact, case-sensitive text ";charset=UTF-8" switches this chunk
                        ' to UTF-8; for example, "charset=utf-8" keeps the default decoding.
                        If strResponse.Contains(";charset=UTF-8") Then
                            strResponse = System.Text.Encoding.UTF8.GetString(byteResponse, 0, bytesRead)
                        End If

                        ' вызываем событие ReceivedData нашего класса
                        RaiseEvent ReceivedData(strResponse)

                    Catch
                    End Try

                    ' Повторно вызываем метод чтения потока 
                    ReadClientStream()
                End If
            Else
                ' Если мы не можем прочитать поток отключаемся от сервера
                ' и выбрасываем событие Disconnected

                If Not IsNothing(sslStream) Then
                    sslStream.Close()
                End If
                sslStream = Nothing
                Client.Close()
                RaiseEvent Disconnected("Disconnect")

            End If
        Catch ex As Exception
            ' при исключении сетевого уровня, считаем, что клиент отключен от сервера
            IsConnected = False
            ' Exceptions here close the streams and raise Disconnected, as a closed stream does.
            Try
                If Not IsNothing(sslStream) Then
                    sslStream.Close()
                End If
                sslStream = Nothing
                If Not IsNothing(Client) Then
                    Client.Close()
                End If
                RaiseEvent Disconnected(ex.Message)
            Catch ex2 As Exception
            End Try

        End Try
    End Sub
    ''' <summary>
    ''' The first caller to find sendingData False becomes the writer and drains the queue on its
    ''' own thread. Callers that arrive while it is writing only enqueue and return, and their
    ''' buffers go out later in the same drain.
    ''' </summary>
    Private Sub EnqueueDataForWrite(
        ByVal sslStream As SslStream,
        ByVal buffer As Byte())

        Try
            If (buffer Is Nothing) Then
                Return
            End If
            ' Enqueued before the flag check, so a running writer still finds this buffer when it
            ' dequeues its next one.
            writePendingData.Enqueue(buffer)

            ' The lock makes the test and the set of sendingData one step, so two callers cannot
            ' both become the writer.
            SyncLock writePendingData
                If sendingData Then
                    Return
                Else
                    sendingData = True
                End If
            End SyncLock
            ' Uses the stream captured by SendData or SendDataByte at call time, not whatever
            ' sslStream holds later.
            Write(sslStream)

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends one buffer and then calls itself again, so buffers leave in queue order; for example,
    ''' A, B and C queued during one send go out as A, B, C.
    ''' </summary>
    Private Sub Write(
        ByVal sslStream As SslStream)

        Dim writeBufer As Byte() = Nothing

        Try
            ' Each pass sends one buffer and comes back here for the next one; the flag is
            ' cleared only when the queue is found empty. The write is synchronous: under Mono a
            ' BeginWrite waits for the pending BeginRead, so nothing would go out until data
            ' arrives.
            If writePendingData.Count > 0 AndAlso writePendingData.TryDequeue(writeBufer) Then

                ' Blocks until the whole buffer is handed to the TLS stream, within the 4000 ms
                ' SendTimeout.
                sslStream.Write(writeBufer, 0, writeBufer.Length)
                Write(sslStream)
            Else
                SyncLock writePendingData
                    sendingData = False
                End SyncLock
            End If

        Catch ex As Exception

            ' If Write throws, for example because the stream passed in is Nothing, the
            ' dequeued buffer is lost. The flag is cleared so that the next send starts a
            ' fresh chain.
            SyncLock writePendingData
                sendingData = False
            End SyncLock
        End Try
    End Sub



    ''' <summary>
    ''' Encodes with Encoding.Default, the same encoding DataReceived uses first when decoding. A
    ''' Nothing string throws inside the Try and is ignored.
    ''' </summary>
    Public Sub SendData(ByVal sData As String)


        Try
            Dim writeBufer() As Byte
            writeBufer = System.Text.Encoding.Default.GetBytes(sData.ToCharArray())

            EnqueueDataForWrite(Me.sslStream, writeBufer)

        Catch
        End Try
    End Sub
    ''' <summary>
    ''' A Nothing array is dropped by EnqueueDataForWrite without raising an error.
    ''' </summary>
    Public Sub SendDataByte(ByVal bData As Byte())

        EnqueueDataForWrite(Me.sslStream, bData)

    End Sub
    ''' <summary>
    ''' Runs on the garbage collector's thread and closes only the network stream and the socket; it
    ''' raises no events.
    ''' </summary>
    Protected Overrides Sub Finalize()
        Try
            If ClientStream IsNot Nothing Then
                ClientStream.Close()
                ClientStream = Nothing
            End If
            If Client IsNot Nothing Then
                Client.Close()
                Client = Nothing
            End If
        Catch
        End Try
    End Sub

    ' Certificate Validations , Settings
    Dim m_sslProtocols As System.Security.Authentication.SslProtocols

End Class

''' <summary>
''' The values are bit flags that are meant to be combined; for example, Einheiten Or Meldungen is
''' 5.
''' </summary>
<Flags>
Public Enum MailOptionen
    Keine = 0
    Einheiten = 1
    Personal = 2
    Meldungen = 4
    NamenAdr = 8
    ''' <summary>
    ''' 255 sets all eight low bits, so it includes every flag defined here; checking HasFlag(Alle)
    ''' is true only when all eight bits are set.
    ''' </summary>
    Alle = 255
End Enum
