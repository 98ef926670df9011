' Holds the plain data types for alarm and message records, vehicles, clients, group and user
' permissions, and the FS_ request and response shapes. Most types only hold fields. The logic
' sits in two places: the time-parsing properties of the two eMonitor record classes, and the
' group permission model. EDokuGruppenListeClass and EDokuUserClass each parse one line split at
' the shared Delimiter. EDokuUserClass fills its Gruppen array and the $-prefixed GruppenRW and
' GruppenRO strings through AddGruppe, and its Berechtigung properties then check a record's
' groups against those memberships.
Imports System.Web
Imports System.Net.Mail
Imports VB = Microsoft.VisualBasic
Imports System.Net.Sockets

Public Class eMonitorRefClass
    Public EID As String = ""
    Public Ref As String = ""
    Public SrvID As String = ""
    Public Sub New()

    End Sub
End Class
Public Class COBRARefClass
    Public EID As String = ""
    Public receiver As String = ""
    Public COBRAID As String = ""
    Public SrvID As String = ""
    Public Sub New()

    End Sub
End Class
''' <summary>
''' Alarm action record that sorts by time: ZeitDT starts as the construction time and is replaced
''' whenever ZeitText is set.
''' </summary>
Public Class eMonitorMassAlarmClass
    Implements IComparable(Of eMonitorMassAlarmClass)
    Public Massnahme As String = ""
    Public Codierung As String = ""

    Private pZeitText As String = ""
    Public ZeitDT As Date = Now

    ''' <summary>
    ''' Keeps the raw text as given and mirrors it into ZeitDT. CDate parses with the current
    ''' culture, and text it cannot parse sets ZeitDT to the current time instead of failing, so
    ''' ZeitText and ZeitDT can disagree.
    ''' </summary>
    Public Property ZeitText() As String
        Get
            Return pZeitText
        End Get
        Set(value As String)
            pZeitText = value
            Try
                ZeitDT = CDate(value)
            Catch ex As Exception
                ZeitDT = Now
            End Try
        End Set
    End Property
    ''' <summary>
    ''' Fourteen digits, year first, so comparing two such strings gives the same order as comparing
    ''' their times, to the second.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ZeitDT.ToString("yyyyMMddHHmmss")
    End Function

    ''' <summary>
    ''' Orders by ZeitDT only, so sorting a list puts records in time order; equal times compare as
    ''' 0 and Nothing sorts first.
    ''' </summary>
    Public Function CompareTo(ByVal compareX As eMonitorMassAlarmClass) As Integer Implements IComparable(Of eMonitorMassAlarmClass).CompareTo
        ' A null value means that this object is greater.
        If compareX Is Nothing Then
            Return 1
        Else
            Return Me.ZeitDT.CompareTo(compareX.ZeitDT)
        End If
    End Function
End Class
''' <summary>
''' Message record with the same time handling as eMonitorMassAlarmClass, carrying a vehicle and a
''' receiver; Empfaenger and Typ start with fixed defaults until a caller sets them.
''' </summary>
Public Class eMonitorMeldungClass
    Implements IComparable(Of eMonitorMeldungClass)
    Public Meldung As String = ""
    Public Einsatzmittel As String = ""
    Public Empfaenger As String = "LeitSt"

    Private pZeitText As String = ""
    Public ZeitDT As Date = Now
    ''' <summary>
    ''' Same parse-or-now rule as in eMonitorMassAlarmClass: a value CDate rejects is kept in
    ''' ZeitText while ZeitDT becomes the current time.
    ''' </summary>
    Public Property ZeitText() As String
        Get
            Return pZeitText
        End Get
        Set(value As String)
            pZeitText = value
            Try
                ZeitDT = CDate(value)
            Catch ex As Exception
                ZeitDT = Now
            End Try
        End Set
    End Property
    Public Overrides Function ToString() As String
        Return ZeitDT.ToString("yyyyMMddHHmmss")
    End Function
    Public Function CompareTo(ByVal compareX As eMonitorMeldungClass) As Integer Implements IComparable(Of eMonitorMeldungClass).CompareTo
        ' A null value means that this object is greater.
        If compareX Is Nothing Then
            Return 1
        Else
            Return Me.ZeitDT.CompareTo(compareX.ZeitDT)
        End If
    End Function
    ''' <summary>
    ''' Declared after the methods but still initialised together with the other fields whenever an
    ''' instance is created.
    ''' </summary>
    Public Typ As String = "LEIS"
End Class
Public Class EMClass
    Public NameLEIS As String = ""
    Public FMS As String = ""
    Public NameELION As String = ""
    Public Name2 As String = ""
    Public Name3 As String = ""
    Public ISSI1 As String = ""
    Public ISSI2 As String = ""
    Public ISSI3 As String = ""
    Public ISSI4 As String = ""
    Public Bemerkung As String = ""
End Class

''' <summary>
''' Per-connection record; TimeConnect and TimeUpdate both start at the creation time, and
''' TimeOffset and AuthLevel start at zero until set.
''' </summary>
Public Class ClientClass
    Public IPPort As String = ""
    Public EID As String = ""
    Public TimeConnect As Date = Now
    Public TimeUpdate As Date = Now
    Public TimeOffset As Integer = 0
    Public CLID As String = ""
    Public AuthLevel As Integer = 0
    Public Username As String = ""
    Public ChatName As String = ""
    Public GruppePri As String = ""
    Public GruppenRW As String = ""
    Public GruppenRO As String = ""
    Public MaxAlterED As Integer = 0
End Class
Public Class AAFUIDListeClass
    Public ID As String = ""
    Public RegX As String = ""
    ''' <summary>
    ''' Parses "ID;RegX", using only the first two fields and trimming both; text without a
    ''' semicolon becomes the trimmed ID with the pattern .*, which matches any text.
    ''' </summary>
    Public Sub New(ByVal Value As String)
        If Value.Contains(";") Then
            Dim Buf() As String
            Buf = Split(Value, ";")
            ID = Buf(0).Trim
            RegX = Buf(1).Trim
        Else
            ID = Value.Trim
            RegX = ".*"
        End If
    End Sub
    ''' <summary>
    ''' Unlike the parsing constructor, lowercases the ID and stores the pattern untrimmed.
    ''' </summary>
    Public Sub New(ByVal xID As String, ByVal xRegX As String)
        ID = xID.ToLower
        RegX = xRegX
    End Sub
End Class
Public Class EDokuGruppenListeClass
    Public ID As String = ""
    Public Name As String = ""
    ''' <summary>
    ''' Starts as "$" so the subgroup list carries the same $ prefix whether or not a line supplies
    ''' it.
    ''' </summary>
    Public Untergruppen As String = "$"
    Public MailTo As String = ""
    Public MailToInfo As String = ""
    Public DiveraKeyAlarm As String = ""

    ''' <summary>
    ''' Parses a Delimiter-separated line of ID and Name, then optional Untergruppen, MailTo,
    ''' MailToInfo and DiveraKeyAlarm. Only ID and Name are trimmed, and missing trailing fields
    ''' keep their defaults. A line without Delimiter sets both ID and Name to the whole trimmed
    ''' value.
    ''' </summary>
    Public Sub New(ByVal Value As String)
        If Value.Contains(Delimiter) Then
            Dim Buf() As String
            Buf = Split(Value, Delimiter)
            ID = Buf(0).Trim
            Name = Buf(1).Trim
            ' The third field is stored with "$" prepended, so a field "A" gives Untergruppen
            ' "$A".
            If UBound(Buf) > 1 Then Untergruppen = "$" & Buf(2)
            If UBound(Buf) > 2 Then MailTo = Buf(3)
            If UBound(Buf) > 3 Then MailToInfo = Buf(4)
            If UBound(Buf) > 4 Then DiveraKeyAlarm = Buf(5)
        Else
            ID = Value.Trim
            Name = Value.Trim
        End If
    End Sub
    Public Sub New(ByVal xID As String, ByVal xName As String)
        ID = xID
        Name = xName
    End Sub
    ''' <summary>
    ''' Stores xUntergruppen exactly as given, without adding the $ prefix.
    ''' </summary>
    Public Sub New(ByVal xID As String, ByVal xName As String, ByVal xUntergruppen As String)
        ID = xID
        Name = xName
        Untergruppen = xUntergruppen
    End Sub
End Class
''' <summary>
''' One group membership. Berechtigung 1 marks read-only and 2 read-write, as AddGruppe reads them,
''' and each constructor that takes no level uses 2.
''' </summary>
Public Class EDokuGruppeClass
    Public ID As String = ""
    Public Name As String = ""
    Public Berechtigung As Integer = 0

    Public Sub New(ByVal xID As String)
        ID = xID
        Berechtigung = 2
    End Sub
    Public Sub New(ByVal xID As String, ByVal xBerechtigung As Integer)
        ID = xID
        Berechtigung = xBerechtigung
    End Sub
    Public Sub New(ByVal xID As String, ByVal xName As String)
        ID = xID
        Name = xName
        Berechtigung = 2
    End Sub
End Class
''' <summary>
''' A user and its groups: Gruppen(0) is the primary group, and later entries are added only through
''' AddGruppe.
''' </summary>
Public Class EDokuUserClass
    Public Username As String = ""
    Public Password As String = ""
    Public UserKey As String = ""
    Public Typ As Integer = 2

    Public Gruppen() As EDokuGruppeClass
    ''' <summary>
    ''' Reads Gruppen(0), so Gruppen must already have been allocated by a constructor.
    ''' </summary>
    Public ReadOnly Property GruppePri As String
        Get
            If IsNothing(Gruppen(0)) = False Then
                Return Gruppen(0).ID
            Else
                Return ""
            End If
        End Get
    End Property
    ''' <summary>
    ''' Concatenations of "$" plus group ID, appended by AddGruppe; the primary group appears in
    ''' neither.
    ''' </summary>
    Private _GruppenRO As String = ""
    Private _GruppenRW As String = ""
    Public ReadOnly Property GruppenRW As String
        Get
            Return _GruppenRW
        End Get
    End Property
    Public ReadOnly Property GruppenRO As String
        Get
            Return _GruppenRO
        End Get
    End Property
    ''' <summary>
    ''' Parses Username, Password, Typ, a UserKey when Typ is 4, then the primary group and any
    ''' further groups, all split at Delimiter. With fewer than four fields or no Delimiter, only
    ''' the defaults are set and Gruppen stays unallocated. Example: fields u, p, 2, G1, _G2, G3
    ''' give primary G1, then G2 read-only and G3 read-write, so GruppenRO is "$G2" and GruppenRW is
    ''' "$G3".
    ''' </summary>
    Public Sub New(ByVal Value As String)
        If Value.Contains(Delimiter) Then
            Dim Buf() As String
            Dim StartPos As Integer = 3
            Buf = Split(Value, Delimiter)
            If UBound(Buf) > 2 Then
                Username = Buf(0)
                Password = Buf(1)
                ' Val reads the leading number of the field and yields 0 for text that starts
                ' without one.
                Typ = CInt(Val(Buf(2)))
                If Typ = 4 Then
                    UserKey = Buf(3)
                    ' A key shorter than two characters is replaced by two joined getMd5 results,
                    ' one over Username and one over Password, each with a fixed suffix.
                    If UserKey.Length < 2 Then
                        UserKey = getMd5(Username & "eLION") & getMd5(Password & "SyveNo")
                    End If
                    StartPos = 4
                End If

                ReDim Gruppen(0)
                ' The primary group is stored directly with level 2 and is not appended to
                ' GruppenRW.
                Gruppen(0) = New EDokuGruppeClass(Buf(StartPos))
                If UBound(Buf) > StartPos Then
                    For I As Integer = StartPos + 1 To UBound(Buf)
                        Dim GruppenTyp As Integer = 2
                        ' A leading underscore marks a read-only group and is stripped before the
                        ' ID is stored; fields that are empty after that are skipped.
                        If Buf(I).StartsWith("_") Then
                            GruppenTyp = 1
                            Buf(I) = Buf(I).Substring(1)
                        End If
                        If Buf(I).Length > 0 Then AddGruppe(Buf(I), GruppenTyp)
                    Next
                End If
            End If
        End If
    End Sub
    Public Sub New(ByVal xUsername As String, ByVal xPassword As String, ByVal xTyp As Integer, ByVal PriGruppe As String)
        ' A type of 0 is taken as 2, the same as the field default.
        If xTyp = 0 Then xTyp = 2
        Username = xUsername
        Password = xPassword
        Typ = xTyp
        ReDim Gruppen(0)
        Gruppen(0) = New EDokuGruppeClass(PriGruppe)
    End Sub
    'Prüft, ob die Übergebene Primäre Gruppe Zugriff auf die RW und RO-Listen hat
    Default Public ReadOnly Property Berechtigung(ByVal PriGr As String, ByVal RWGr As String, ByVal ROGr As String) As Integer
        Get
            If PriGr = "" Then Return 2
            Dim Back As Integer = 0

            If IsNothing(Gruppen(0)) = False Then
                If Gruppen(0).ID = "" Then Return 2
                If Gruppen(0).ID = PriGr Then Return 2
                For I As Integer = LBound(Gruppen) To UBound(Gruppen)
                    ' Prefix match, so a group also covers primary IDs that begin with its own ID.
                    If PriGr.StartsWith(Gruppen(I).ID) Then
                        If Back < Gruppen(I).Berechtigung Then Back = Gruppen(I).Berechtigung
                    End If
                    If RWGr.Contains("$" & Gruppen(I).ID) Then
                        If Back < Gruppen(I).Berechtigung Then Back = Gruppen(I).Berechtigung
                    End If
                    ' A read-only hit never lowers a level already found, and a later RW or prefix
                    ' match in the loop can still raise the result to 2.
                    If ROGr.Contains("$" & Gruppen(I).ID) And Back = 0 Then
                        Back = 1
                    End If
                Next
            Else
                Return 2
            End If

            Return Back
        End Get
    End Property
    'Prüft, ob die übergebenen RW und RO - Gruppen, inkl. Primärer Gruppe kombiniert durch den Delimiter - Zugriff haben
    Default Public ReadOnly Property Berechtigung(ByVal RWROGr As String) As Integer
        Get
            If RWROGr = "" Then Return 2
            Dim PriGr As String = ""
            Dim RWGr As String = ""
            Dim ROGr As String = ""
            If RWROGr.Contains(Delimiter) Then
                Dim Buf() As String
                Buf = Split(RWROGr, Delimiter)
                PriGr = Buf(0)
                RWGr = Buf(1)
                If UBound(Buf) > 1 Then
                    ROGr = Buf(2)
                End If
            Else
                PriGr = RWROGr
            End If
            If PriGr = "" Then Return 2
            Dim Back As Integer = 0

            If IsNothing(Gruppen(0)) = False Then
                If Gruppen(0).ID = "" Then Return 2
                If Gruppen(0).ID = PriGr Then Return 2
                For I As Integer = LBound(Gruppen) To UBound(Gruppen)
                    If PriGr.StartsWith(Gruppen(I).ID) Then
                        If Back < Gruppen(I).Berechtigung Then Back = Gruppen(I).Berechtigung
                    End If
                    If RWGr.Contains("$" & Gruppen(I).ID) Then
                        If Back < Gruppen(I).Berechtigung Then Back = Gruppen(I).Berechtigung
                    End If
                    If ROGr.Contains("$" & Gruppen(I).ID) And Back = 0 Then
                        Back = 1
                    End If
                Next
            Else
                Return 2
            End If

            Return Back
        End Get
    End Property
    ''' <summary>
    ''' Grows Gruppen by one with ReDim Preserve, so Gruppen must already exist; a level other than
    ''' 1 or 2 is stored but added to neither list.
    ''' </summary>
    Public Sub AddGruppe(Gruppe As EDokuGruppeClass)
        ReDim Preserve Gruppen(UBound(Gruppen) + 1)
        Gruppen(UBound(Gruppen)) = Gruppe
        If Gruppe.Berechtigung = 1 Then
            _GruppenRO &= "$" & Gruppe.ID
        End If
        If Gruppe.Berechtigung = 2 Then
            _GruppenRW &= "$" & Gruppe.ID
        End If
    End Sub
    ''' <summary>
    ''' Same as the other overload, but builds the group record from the ID and level itself.
    ''' </summary>
    Public Sub AddGruppe(GruppeID As String, xBerechtigung As Integer)
        ReDim Preserve Gruppen(UBound(Gruppen) + 1)
        Gruppen(UBound(Gruppen)) = New EDokuGruppeClass(GruppeID, xBerechtigung)
        If xBerechtigung = 1 Then
            _GruppenRO &= "$" & GruppeID
        End If
        If xBerechtigung = 2 Then
            _GruppenRW &= "$" & GruppeID
        End If
    End Sub
End Class
Public Class FS_DbAddress
    Public Id As Integer
    Public ZipCode As String
    Public City As String
    Public District As String
    Public Street As String
    Public HouseNumber As String
    Public CityWithDistrict As String
    Public CityWithDistrictAndZipCode As String
    Public StreetWithHouseNumber As String
    Public Latitude As Double
    Public Longitude As Double
End Class
Public Class FS_Address
    Public Address As String = ""
    Public Street As String = ""
    Public HouseNumber As String = ""
    Public ZipCode As String = ""
    Public City As String = ""
    Public District As String = ""
    Public CityWithDistrict As String = ""
    Public CityWithDistrictAndZipCode As String = ""
    Public StreetWithHouseNumber As String = ""
    Public Lat As Double = 0.0
    Public Lng As Double = 0.0
End Class
Public Class FS_Address_Post
    Public Street As String = ""
    Public HouseNumber As String = ""
    Public City As String = ""
    Public District As String = ""
End Class
Public Class FS_Position
    Public Latitude As Double = 0.0
    Public Longitude As Double = 0.0
End Class
Public Class FS_Einsatz
    Public Id As Integer
    Public Color As String
    Public Category As String
    Public Keyword As String
    Public Facts As String
    Public Start As String
    Public Address As FS_Address
    Public Number As String = ""
    Public Properties As FS_Properties()
    Public SiteId As Integer
    Public Ric As String = ""
End Class
Public Class FS_Einsatz_Update
    Public Start As String
    ''' <summary>
    ''' Brackets let the VB keyword End be used as the field name.
    ''' </summary>
    Public [End] As String
    Public Status As Integer
    Public AlarmEnabled As Boolean = False
    Public Keyword As String
    Public Address As FS_Address_Post
    Public Reporter As FS_Reporter
    Public Position As FS_Position
    Public Facts As String
    Public Ric As String
    Public Number As String = ""
    ''' <summary>
    ''' Source defaults to a fixed sender name, as in FS_Einsatz_Meldung and FS_Vehicle_Status.
    ''' </summary>
    Public Source As String = "eLIONServer"
    Public Properties As FS_Properties()
End Class
Public Class FS_Properties
    Public Key As String
    Public Value As String
End Class
Public Class FS_Reporter
    Public Name As String
    Public PhoneNumber As String
End Class
Public Class FS_Einsatz_Meldung
    Public TimeStamp As String
    Public MessageText As String
    Public SenderName As String
    Public ReceiverName As String
    Public Source As String = "eLIONServer"
End Class
Public Class FS_Einsatz_EM
    Public Name As String
    Public RadioID As String
    Public Assigned As String
    Public Alerted As String
    Public Finished As String
    Public Status1 As String
    Public Status2 As String
    Public Status3 As String
    Public Status4 As String
    Public Status7 As String
    Public Status8 As String
    Public Crew As Integer
    Public RespiratorCarriers As Integer
End Class
Public Class FS_Vehicle_Status
    Public Status As Integer
    Public Position As FS_Position
    Public StatusTimestamp As String
    Public PositionTimestamp As String
    Public Source As String = "eLIONServer"
End Class
''' <summary>
''' Unlike the other FS_ types, uses auto-properties and a DateTime for its timestamp; the others
''' carry times as strings.
''' </summary>
Public Class FS_PositionModel
    Public Property VehicleId As Integer
    Public Property RadioIdentifier As String
    Public Property Latitude As Double
    Public Property Longitude As Double
    Public Property Timestamp As DateTime
End Class
