''' <summary>
''' Decodes one WebSocket frame, given as a string or as a byte array, into its FIN flag, opcode,
''' payload length, total frame length and unmasked payload. It also declares plain data holders for
''' radio, position, SDS, status, call, Divera and incident documentation records. Both WSSMsgClass
''' constructors read the two header bytes, then the optional extended length and mask key, and XOR
''' the payload with that key; Type = -1 marks a frame too short to decode. EDokuClass keeps its
''' messages in a fixed array filled from index 0, where the first empty slot ends the list, and
''' three properties find, add and mark entries in that array. EDokuListeClass sorts by start time,
''' and EDokuFahrzeugClass flattens a vehicle into one delimited line.
''' </summary>
Public Class WSSMsgClass       'Websocket Datenpaket

    Public Text As String = ""
    Public Data As Byte()
    ''' <summary>
    ''' Opcode from the low four bits of the first byte; it stays 1 until a constructor overwrites
    ''' it, and -1 marks a failed decode.
    ''' </summary>
    Public Type As Integer = 1
    Public Fin As Boolean = True
    ''' <summary>
    ''' Payload length, taken from the 7-bit field or from the extended length bytes.
    ''' </summary>
    Public DataLen As ULong = 0
    ''' <summary>
    ''' Header size plus DataLen once the header has been read. It is set even when the payload
    ''' check later fails, so it still shows how many bytes the whole frame needs. Exits at the
    ''' earlier header checks leave the initializer value in place.
    ''' </summary>
    Public PacketLen As ULong = 99990

    Public Sub New(ByVal Msg As String)

        ' The string path rejects input under 3 characters, while the byte-array constructor
        ' accepts 2 bytes; a rejected frame leaves Data as Nothing.
        If Msg.Length < 3 Then
            Text = ""
            Type = -1
            Exit Sub
        End If
        ' From here on parsing works on the bytes EncodingDefault yields, and each step matches
        ' the byte-array constructor.
        Dim FrameBytes As Byte() = EncodingDefault.GetBytes(Msg)

        If (FrameBytes(0) And &H80) = &H80 Then
            Fin = True
        Else
            Fin = False
        End If
        ' Example: a first byte of 0x81 gives Fin True and Type 1, while 0x08 gives Fin False and
        ' Type 8.
        Type = FrameBytes(0) And &HF

        Dim byte2 As Byte = FrameBytes(1)
        Dim Len As Integer = (byte2 And &H7F)
        Dim Mask As Boolean = False

        If (byte2 And &H80) = &H80 Then
            Mask = True
        End If

        DataLen = Len
        Dim Offset As Integer = 2

        ' A 7-bit length of 126 means a 16-bit big-endian length follows in bytes 2 and 3; for
        ' example 0x01 0x00 gives DataLen 256 and moves the mask key to byte 4.
        If Len = &H7E Then

            If FrameBytes.Length < 4 Then
                Text = ""
                Type = -1
                Exit Sub
            End If
            DataLen = FrameBytes(2) * &H100 + FrameBytes(3)
            Offset = 4

        ElseIf Len = &H7F Then

            ' A 7-bit length of 127 selects the long form, whose length is built here from bytes 4
            ' through 9 and pushes the mask key to byte 10.
            If FrameBytes.Length < 10 Then
                Text = ""
                Type = -1
                Exit Sub
            End If
            DataLen = FrameBytes(4) * &H10000 * &H10000 * &H100 + FrameBytes(5) * &H10000 * &H10000 + FrameBytes(6) * &H100 * &H100 * &H100 + FrameBytes(7) * &H100 * &H100 + FrameBytes(8) * &H100 + FrameBytes(9)
            Offset = 10

        End If

        ' A masked frame must contain its 4-byte key before the key loop indexes into it.
        If Mask = True AndAlso FrameBytes.Length < Offset + 4 Then
            Text = ""
            Type = -1
            Exit Sub
        End If
        ' There are always four key bytes; an unmasked frame gets zeros, so the XOR loop below
        ' leaves its payload unchanged.
        Dim masks As List(Of Byte) = New List(Of Byte)
        Dim i As Integer
        For i = Offset To Offset + 3
            If Mask = True Then
                masks.Add(FrameBytes(i))
            Else
                masks.Add(0)
            End If
        Next
        ' The payload starts after the key when masked, or directly at Offset otherwise. Example:
        ' header 0x81 0x85 plus a key gives Offset 2, DataIndex 6 and PacketLen 6 + 5 = 11.
        Dim DataIndex As Integer = Offset + 4

        If (Mask = False) Then
            DataIndex = Offset
        End If

        PacketLen = DataLen + DataIndex

        ' For an incomplete payload only Type is set to -1; Text stays empty and Data stays
        ' Nothing, but DataLen and PacketLen already hold the values read from the header.
        If (FrameBytes.Length - DataIndex < DataLen) Then
            Type = -1
            Exit Sub
        End If
        ' With DataLen 0 this declares an empty array, the loop below runs zero times, and Text
        ' ends up empty.
        Dim decoded(DataLen - 1) As Byte

        Dim dataEncodedIndex As Integer = 0
        Dim maskIndex As Integer = 0
        ' maskIndex serves both as the output position and as the key cursor, so payload byte k is
        ' XORed with key byte k Mod 4.
        For dataEncodedIndex = DataIndex To PacketLen - 1
            Dim maskByte As Byte = masks(maskIndex Mod 4)
            Dim encodedByte As Byte = FrameBytes(dataEncodedIndex)
            decoded(maskIndex) = encodedByte Xor maskByte
            maskIndex = maskIndex + 1
        Next

        ' The payload is always read as UTF-8 text, whatever the opcode; Data keeps the raw
        ' unmasked bytes.
        Text = System.Text.Encoding.UTF8.GetString(decoded)
        Data = decoded

    End Sub

    ''' <summary>
    ''' Same decoder as the string constructor, but it works directly on the received bytes with no
    ''' encoding step.
    ''' </summary>
    Public Sub New(ByVal bData As Byte())

        If bData.Length < 2 Then
            Text = ""
            Type = -1
            Exit Sub
        End If

        If (bData(0) And &H80) = &H80 Then
            Fin = True
        Else
            Fin = False
        End If
        Type = bData(0) And &HF

        Dim byte2 As Byte = bData(1)
        Dim Len As Integer = (byte2 And &H7F)
        Dim Mask As Boolean = False

        If (byte2 And &H80) = &H80 Then
            Mask = True
        End If

        DataLen = Len
        Dim Offset As Integer = 2

        If Len = &H7E Then

            If bData.Length < 4 Then
                Text = ""
                Type = -1
                Exit Sub
            End If
            DataLen = bData(2) * &H100 + bData(3)
            Offset = 4

        ElseIf Len = &H7F Then

            If bData.Length < 10 Then
                Text = ""
                Type = -1
                Exit Sub
            End If
            DataLen = bData(4) * &H10000 * &H10000 * &H100 + bData(5) * &H10000 * &H10000 + bData(6) * &H100 * &H100 * &H100 + bData(7) * &H100 * &H100 + bData(8) * &H100 + bData(9)
            Offset = 10

        End If

        If Mask = True AndAlso bData.Length < Offset + 4 Then
            Text = ""
            Type = -1
            Exit Sub
        End If
        Dim masks As List(Of Byte) = New List(Of Byte)
        Dim i As Integer
        For i = Offset To Offset + 3
            If Mask = True Then
                masks.Add(bData(i))
            Else
                masks.Add(0)
            End If
        Next
        Dim DataIndex As Integer = Offset + 4

        If (Mask = False) Then
            DataIndex = Offset
        End If

        PacketLen = DataLen + DataIndex

        ' Once this check passes, every index up to PacketLen - 1 lies inside bData.
        If (bData.Length - DataIndex < DataLen) Then
            Type = -1
            Exit Sub
        End If
        Dim decoded(DataLen - 1) As Byte

        Dim dataEncodedIndex As Integer = 0
        Dim maskIndex As Integer = 0
        For dataEncodedIndex = DataIndex To PacketLen - 1
            Dim maskByte As Byte = masks(maskIndex Mod 4)
            Dim encodedByte As Byte = bData(dataEncodedIndex)
            decoded(maskIndex) = encodedByte Xor maskByte
            maskIndex = maskIndex + 1
        Next

        Text = System.Text.Encoding.UTF8.GetString(decoded)
        Data = decoded

    End Sub

End Class

''' <summary>
''' State of one radio device. Like the other WS records it carries a fixed type string, and ts is
''' set to the creation time unless the caller assigns it.
''' </summary>
Public Class WSdev

    Public type As String = "radio"
    Public radioID As Integer = 0
    Public radioName As String = ""
    Public active As Integer = 0
    Public vendor As String = ""
    Public model As String = ""
    Public serial As String = ""
    Public swVersion As String = ""
    Public ISSI As String = ""
    Public OPTA As String = ""
    Public TEI As String = ""
    Public mode As Integer = -1
    Public GSSI As String = ""
    Public GSSIname As String = ""
    Public RSSI As Integer = 99
    Public cellID As Integer = 0
    Public cellName As String = ""
    Public volume As Integer = -1
    Public ts As Date = Now
    Public enaLIP As Boolean = False
    Public enaSDSRC As Boolean = False
    Public enaHMD As Boolean = False
    Public enaCallOut As Boolean = False
    Public colForeground As String = "#000000"
    Public colBackground As String = "#FFFFFF"

End Class

''' <summary>
''' Position report for a source SSI; ts again defaults to the moment the object is created.
''' </summary>
Public Class WSpos

    Public type As String = "pos"
    Public srcSSI As String = ""
    Public srcName As String = ""
    Public Lat As Double
    Public Lon As Double
    Public Alt As Double
    Public FixQual As Integer = 0
    Public ts As Date = Now

End Class

Public Class WSsds

    Public type As String = "sds"
    Public destSSI As String = ""
    Public destName As String = ""
    Public srcSSI As String = ""
    Public srcName As String = ""
    Public ProtocolID As Integer = 0
    Public text As String = ""
    Public ts As Date = Now
    Public radioID As Integer = 1
    Public radioName As String = ""
    Public remark As String = ""

End Class

Public Class WSstatus

    Public type As String = "status"
    Public status As String = ""
    Public statusCode As String = ""
    Public statusText As String = ""
    Public destSSI As String = ""
    Public destName As String = ""
    Public srcSSI As String = ""
    Public srcName As String = ""
    Public ts As Date = Now
    Public radioID As Integer = 1
    Public radioName As String = ""

End Class

''' <summary>
''' tsStart is filled at creation, while tsEnd keeps Date's default value until it is assigned.
''' </summary>
Public Class WScall

    Public type As String = "call"
    Public ID As String = ""
    Public destSSI As String = ""
    Public destName As String = ""
    Public srcSSI As String = ""
    Public srcName As String = ""
    Public srcOPTA As String = ""
    Public tsStart As Date = Now
    Public tsEnd As Date
    Public radioID As Integer = 1
    Public radioName As String = ""
    Public callType As Integer = 1
    Public priority As Short = 0

End Class

#Region "Divera 24/7"

Public Class Divera_SID

    Public SID As String

    Public Upgrades As String()

    Public pingInterval As Integer

    Public pingTimeout As Integer

End Class

Public Class Divera_Vehicle
    Public id As Integer

    Public fmsstatus_id As Integer

    Public fmsstatus_note As String

    Public fmsstatus_ts As Integer

End Class

''' <summary>
''' Pairs a Divera_Vehicle with a cluster number.
''' </summary>
Public Class Divera_cluster_vehicle

    Public Property vehicle As Divera_Vehicle

    Public Property cluster As Integer

End Class

Public Class Divera_JWT

    Public Property jwt As String

End Class

''' <summary>
''' Response wrapper holding a success flag and a data object that carries the token string.
''' </summary>
Public Class Divera_result_JWT

    Public Property success As Boolean

    Public Property data As Divera_JWT

End Class

''' <summary>
''' Holds the standard JWT claims iss, aud, jti, iat and exp, followed by the payload fields; iat
''' and exp are stored as Integer seconds.
''' </summary>
Public Class Divera_JWT_Payload

    Public Property iss As String 'issuer

    Public Property aud As String 'audience(Divera 24/7)

    Public Property jti As String 'json web token id (unique ID)



    Public Property iat As Integer 'issued at, UNIX Timestamp

    Public Property exp As Integer 'expiration, UNIX Timestamp



    '*** Payload


    Public Property ucr As Integer 'Unit context resource ID

    Public Property ucr_id As Integer 'Unit context ID


    Public Property allowed_ucr As Object 'Erlaubte Unit context resource IDs

    Public Property allowed_cluster As Object() 'Erlaubte Cluster IDs


    Public Property user As Integer 'User ID

    Public Property user_id As Integer 'User ID

    Public Property usergroup_id As Integer 'Usergroup ID


    Public Property cluster_id As Integer 'Cluster ID


    Public Property rmb As Boolean 'Remember-Me-Modus

    Public Property client As String

End Class

#End Region

''' <summary>
''' Full incident documentation record. Its fixed-size arrays hold sections, messages, units,
''' personnel and material, and Meldungen is changed through the three properties below.
''' </summary>
Public Class EDokuClass
    Public Aktiv As Integer = 0 '0=inaktiv, 1=Neu/Aktiv,10=nach Archivierung/gesendet,11=in Bearbeitung (für EDOKU-Interface), 99=disposed
    Public EID As String = ""
    Public EinsatzNr As String = ""
    Public LstReferenz As String = ""
    Public COBRA_ID As String = ""
    Public StichwortText As String = ""
    Public StichwortID As String = ""
    Public StichwortText2 As String = ""
    Public StichwortID2 As String = ""
    Public Strasse As String = ""
    Public Hausnummer As String = ""
    Public Ort As String = ""
    Public Kommune As String = ""
    Public Text As String = ""
    Public ZielN As Double = 0D
    Public ZielE As Double = 0D
    Public ZielPrecision As Integer = 0 '0:genau, 1:Straße, 2:Ort
    Public Abschnitte(0 To 5) As String
    ''' <summary>
    ''' Has 2001 slots. Entries are packed from index 0, the first Nothing or empty slot ends the
    ''' list, and a leading "-" marks an entry as deleted.
    ''' </summary>
    Public Meldungen(0 To 2000) As String 'zentrale Feuerwehr Einsatzdokumentation
    Public Einheiten(0 To 200) As String, Personal(0 To 100) As String, Material(0 To 100) As String
    Public ZeitBeginn As Date, ZeitEnde As Date
    Public Lage As String = "", Massnahmen As String = ""
    Public Kostenpflichtig As Integer = 0
    Public AdrGeschaedigter As String = "", AdrEigentuemer As String = "", AdrKostentraeger As String = "", KfzKostentraeger As String = "", Entfernung As String = "", Alarmschleifen As String = ""
    Public IsTELEinsatz As Integer = 0, IsTELSubEinsatz As Integer = 0, TELSubPrio As String = "", TELeinsaetze As String = "" 'Hauptname|Einsatznr|ID#Nebenname|Einsatznr|ID
    Public SoSiFahrt As Integer = 0, Wetter As String = "", MeldenderName As String = "", MeldenderTelefon As String = ""

    ''' <summary>
    ''' Default property: returns the index of the first entry ending with T, scanning only up to
    ''' the first empty slot, or -1 if none matches. Example: with entries "a|x" and "b|y" and T =
    ''' "y" it returns 1. Deleted entries still match, because only the ending is compared.
    ''' </summary>
    Default Public ReadOnly Property MeldungVorhanden(ByVal T As String) As Integer
        Get
            Dim P As Integer
            For i = 0 To UBound(Meldungen)
                If Meldungen(i) Is Nothing OrElse Meldungen(i) = "" Then Exit For
                If Meldungen(i).EndsWith(T) Then
                    P = i
                    Return P
                End If
            Next

            Return -1
        End Get
    End Property

    ''' <summary>
    ''' Writes value into the first empty slot unless an earlier entry already ends with it, so
    ''' adding the same value twice stores it once. When all 2001 slots are filled, the value is
    ''' dropped without notice.
    ''' </summary>
    Public WriteOnly Property MeldungNeu() As String
        Set(ByVal value As String)
            For i = 0 To UBound(Meldungen)
                If Meldungen(i) IsNot Nothing AndAlso Meldungen(i) <> "" Then
                    If Meldungen(i).EndsWith(value) Then
                        Exit Property
                    End If
                Else
                    Meldungen(i) = value
                    Exit Property
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' Marks the first entry ending with value as deleted by prefixing "-"; an entry already marked
    ''' is left alone, and an absent value changes nothing. Unlike the other two properties, this
    ''' one also looks past empty slots.
    ''' </summary>
    Public WriteOnly Property MeldungLoeschen() As String
        Set(ByVal value As String)
            For i = 0 To UBound(Meldungen)
                If Meldungen(i) IsNot Nothing AndAlso Meldungen(i) <> "" AndAlso Meldungen(i).EndsWith(value) Then
                    If Meldungen(i).StartsWith("-") Then Exit Property
                    Meldungen(i) = "-" & Meldungen(i)
                    Exit Property
                End If
            Next
        End Set
    End Property

    ''' <summary>
    ''' MemberwiseClone copies only references, so the copy shares the Meldungen, Einheiten,
    ''' Personal, Material and Abschnitte arrays with the original; MeldungNeu on either object
    ''' changes both.
    ''' </summary>
    Public Function ShallowCopy() As EDokuClass
        Return DirectCast(Me.MemberwiseClone, EDokuClass)
    End Function

End Class

Public Class EDokuListeClass
    Implements IComparable(Of EDokuListeClass)
    Public EID As String = ""
    Public EinsatzNr As String = ""
    Public StichwortText As String = ""
    Public Strasse As String = ""
    Public Hausnummer As String = ""
    Public Ort As String = ""
    Public Text As String = ""
    Public ZeitBeginn As Date
    Public ZeitEnde As Date
    Public GruppePri As String = ""
    Public GruppenRW As String = ""
    Public GruppenRO As String = ""
    Public ZeitUpdate As Date = "01.01.2000 00:00:00"
    Public MasterSlaveSync As Integer = 0
    Public PermissionChanged As Boolean = False
    Public ZeitMailSent As Date = "01.01.2000 00:00:00"
    Public MailInfoSent As Integer = 0
    Public DiveraAlarmSent As Integer = 0
    Public SOURCE As String = ""

    Public Function CompareTo(ByVal compareX As EDokuListeClass) As Integer _
            Implements IComparable(Of EDokuListeClass).CompareTo
        Dim retVal As Integer

        ' A Nothing argument sorts before any instance. Otherwise entries are ordered by
        ' ZeitBeginn ascending, and equal start times compare as 0.
        If compareX Is Nothing Then
            retVal = 1

        Else
            retVal = Me.ZeitBeginn.CompareTo(compareX.ZeitBeginn)

        End If

        Return retVal

    End Function
End Class

Public Class EDokuListeWSClass
    Public EID As String = ""
    Public EinsatzNr As String = ""
    Public Stichwort As String = ""
    Public Strasse As String = ""
    Public Hausnummer As String = ""
    Public Ort As String = ""
    Public Text As String = ""
    Public ZeitBeginn As String = ""
    Public ZeitEnde As String = ""
    Public CanWrite As Boolean = False

End Class

Public Class EDokuFahrzeugClass
    Public Name As String = "", Staerke As String = "", Abschnitt As String = "0: Gesamt", FMS As String = "", Info As String = "", Km As String = ""
    Public ImEinsatz As Integer = 0, AGT As String = ""
    Public ZeitS3 As String = "", ZeitS4 As String = "", ZeitS1 As String = "", ZeitS2 As String = ""
    Public ZeitS6 As String = "", ZeitS7 As String = "", ZeitS8 As String = "", ZeitZu As String = "", ZeitUe As String = ""
    Public DateTimeS1 As Date = "01.01.2000 00:00:00", DateTimeS2 As Date = "01.01.2000 00:00:00", DateTimeS3 As Date = "01.01.2000 00:00:00", DateTimeS4 As Date = "01.01.2000 00:00:00"
    Public DateTimeS6 As Date = "01.01.2000 00:00:00", DateTimeS7 As Date = "01.01.2000 00:00:00", DateTimeS8 As Date = "01.01.2000 00:00:00", DateTimeZugeteilt As Date = "01.01.2000 00:00:00", DateTimeUebermittelt As Date = "01.01.2000 00:00:00"

    ''' <summary>
    ''' Joins 16 values with Delimiter2 in a fixed order: six text fields, then the S3, S4, S1, S2,
    ''' S7 and S8 times, Zugeteilt, Uebermittelt, AGT and finally S6. ImEinsatz and the ZeitS*
    ''' strings are not included. A reader that splits this line by position would shift if the
    ''' order changed, so new values belong at the end.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name & Delimiter2 &
            Staerke & Delimiter2 &
            Abschnitt & Delimiter2 &
            FMS & Delimiter2 &
            Info & Delimiter2 &
            Km & Delimiter2 &
            XDate(DateTimeS3) & Delimiter2 &
            XDate(DateTimeS4) & Delimiter2 &
            XDate(DateTimeS1) & Delimiter2 &
            XDate(DateTimeS2) & Delimiter2 &
            XDate(DateTimeS7) & Delimiter2 &
            XDate(DateTimeS8) & Delimiter2 &
            XDate(DateTimeZugeteilt) & Delimiter2 &
            XDate(DateTimeUebermittelt) & Delimiter2 &
            AGT & Delimiter2 &
            XDate(DateTimeS6)
    End Function

End Class

''' <summary>
''' Incident details with string dates. Unlike the other string fields, Lage and Massnahmen have no
''' initializer and start as Nothing.
''' </summary>
Public Class EinsatzWSclass
    Public EID As String = ""
    Public EinsatzNr As String = ""
    Public LstReferenz As String = ""
    Public Stichwort As String = ""
    Public Strasse As String = ""
    Public Hausnummer As String = ""
    Public Ort As String = ""
    Public Text As String = ""
    Public ZielN As Double = 0D
    Public ZielE As Double = 0D
    Public ZeitBeginn As String = ""
    Public ZeitEnde As String = ""
    Public Lage As String
    Public Massnahmen As String
    Public Kostenpflichtig As Integer = 0
    Public AdrGeschaedigter As String = "", AdrEigentuemer As String = "", AdrKostentraeger As String = "", KfzKostentraeger As String = "", Entfernung As String = "", Alarmschleifen As String = ""
    Public SoSiFahrt As Integer = 0, Wetter As String = "", MeldenderName As String = "", MeldenderTelefon As String = ""
End Class

''' <summary>
''' One message entry with its parts split into fields and a Geloescht flag that defaults to False.
''' </summary>
Public Class MeldungWSclass
    Public Zeit As String = ""
    Public Typ As String = ""
    Public Abschnitt As String = ""
    Public Sender As String = ""
    Public Empfaenger As String = ""
    Public Text As String = ""
    Public AuftragID As String = ""
    Public Geloescht As Boolean = False
End Class

Public Class PersonalWSclass
    Public Name As String = "", Einheit As String = "", Funktion As String = "", PAmin As String = "", Bemerkung As String = ""
    Public VA As Integer = 0
End Class
