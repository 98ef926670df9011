''' <summary>
''' EinsatzClass keeps one incident record: up to five alarm codes, each with a text looked up in
''' the DME or FME tables and the time it was stored, plus address, target coordinates and caller
''' fields. ASKennung fills the lowest free code slot and appends the code to myAlleKennungen.
''' CheckAS empties slots older than a given age and takes their codes out of that list again, so
''' both rely on the list matching the slots. EinsatzClass and FahrzeugClass turn records into
''' delimiter-separated strings tagged ":EC:", ":FZ:" or ":FP:" and parse them back in the same
''' field order, with de-DE dates and en-US numbers; TETRAgeraetClass does the same with Delimiter2
''' and a "TC" tag. Most other classes only hold fields, and GKclass turns Gauss-Krüger grid values
''' into latitude and longitude and moves geographic coordinates between two ellipsoids with a
''' Helmert transformation.
''' </summary>
<Serializable()> Public Class EinsatzClass
    '############################################################################################
    '+++++++++  E I N S A T Z      I N F O R M A T I O N E N  +++++++++++++++++++++++++++++++++++
    '############################################################################################
    Dim myAS1kennung As String = ""
    Dim myAS2kennung As String = ""
    Dim myAS3kennung As String = ""
    Dim myAS4kennung As String = ""
    Dim myAS5kennung As String = ""
    ''' <summary>
    ''' Each text is filled by GetKennungText when ASKennung stores the matching code, and CheckAS
    ''' clears it together with the code.
    ''' </summary>
    Dim myAS1Text As String = ""
    Dim myAS2Text As String = ""
    Dim myAS3Text As String = ""
    Dim myAS4Text As String = ""
    Dim myAS5Text As String = ""

    ''' <summary>
    ''' Each time is set to Now when ASKennung fills the slot, and CheckAS measures the slot's age
    ''' from it; a slot whose code is empty is never checked, so its time does not matter then.
    ''' </summary>
    Dim myAS1Zeit As Date
    Dim myAS2Zeit As Date
    Dim myAS3Zeit As Date
    Dim myAS4Zeit As Date
    Dim myAS5Zeit As Date

    Public Aktiv As Integer = 0
    Public Gedruckt As Integer = 0
    Public StichwortText As String = ""
    Public StichwortID As String = ""
    Public Strasse As String = ""
    Public Hausnummer As String = ""
    Public HausNr1 As Integer = 0
    Public HausNr2 As Integer = 0
    Public HausNrZusatz As String = ""
    Public Ort As String = ""
    Public PLZ As String = ""
    Public StadtGemeinde As String = ""
    Public StrasseNummer As String = ""
    Public Objekt As String = ""
    Public ZusatzInfo As String = ""
    Public Text As String = ""
    Public ZielN As Double = 0
    Public ZielE As Double = 0
    Public ZielPrecision As Integer = 0
    Public SoSi As Integer = -1
    ''' <summary>
    ''' Unlike most string fields here, the AF*FMS and AF*Text fields have no initial value and
    ''' start as Nothing rather than "".
    ''' </summary>
    Public AF1FMS As String
    Public AF1Text As String
    Public AF1Status As Integer
    Public AF2FMS As String
    Public AF2Text As String
    Public AF2Status As Integer
    Public AF3FMS As String
    Public AF3Text As String
    Public AF3Status As Integer
    Public AF4FMS As String
    Public AF4Text As String
    Public AF4Status As Integer
    Public AF5FMS As String
    Public AF5Text As String
    Public AF5Status As Integer
    Public AF6FMS As String
    Public AF6Text As String
    Public AF6Status As Integer
    Public AF7FMS As String
    Public AF7Text As String
    Public AF7Status As Integer
    Public AF8FMS As String
    Public AF8Text As String
    Public AF8Status As Integer
    Public AF9FMS As String
    Public AF9Text As String
    Public AF9Status As Integer
    ''' <summary>
    ''' Read and written through Zeit; String2EinsatzClass fills it from the second field of an
    ''' ":EC:" string.
    ''' </summary>
    Dim myZeit As Date
    Public SonderAlarmJa As String = ""
    Public SonderAlarmNein As Boolean = False
    Public ObjektInfo1 As String = ""
    Public ObjektInfo2 As String = ""
    Public Quelle As String = ""
    Public MeldenderName As String = ""
    Public MeldenderTel As String = ""
    Public Betroffene As String = ""
    Public Bemerkung As String = ""
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Public WriteOnly Property ASKennung As String
        Set(value As String)
            ' The value goes into the first empty slot from 1 to 5 unless myAlleKennungen already
            ' contains it. When all five slots hold codes, the value is dropped without notice.
            ' Whole codes between "/" are compared, so "12" is stored beside "123"; an empty value
            ' is never stored, as "//" is always found.
            If myAS1kennung = "" And Not ("/" & myAlleKennungen & "/").Contains("/" & value & "/") Then
                myAS1kennung = value
                myAS1Text = GetKennungText(value)
                myAlleKennungen = myAlleKennungen & "/" & value
                myAS1Zeit = Now
            Else
                If myAS2kennung = "" And Not ("/" & myAlleKennungen & "/").Contains("/" & value & "/") Then
                    myAS2kennung = value
                    myAS2Text = GetKennungText(value)
                    myAlleKennungen = myAlleKennungen & "/" & value
                    myAS2Zeit = Now
                Else
                    If myAS3kennung = "" And Not ("/" & myAlleKennungen & "/").Contains("/" & value & "/") Then
                        myAS3kennung = value
                        myAS3Text = GetKennungText(value)
                        myAlleKennungen = myAlleKennungen & "/" & value
                        myAS3Zeit = Now
                    Else
                        If myAS4kennung = "" And Not ("/" & myAlleKennungen & "/").Contains("/" & value & "/") Then
                            myAS4kennung = value
                            myAS4Text = GetKennungText(value)
                            myAlleKennungen = myAlleKennungen & "/" & value
                            myAS4Zeit = Now
                        Else
                            If myAS5kennung = "" And Not ("/" & myAlleKennungen & "/").Contains("/" & value & "/") Then
                                myAS5kennung = value
                                myAS5Text = GetKennungText(value)
                                myAlleKennungen = myAlleKennungen & "/" & value
                                myAS5Zeit = Now
                            End If
                        End If
                    End If
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds every stored code, each with a leading "/", e.g. "/123/456"; ASKennung appends to it
    ''' and CheckAS removes from it, and its content is what decides whether a code counts as
    ''' already stored.
    ''' </summary>
    Dim myAlleKennungen As String = ""      'fällt raus beim Serialisieren

    ''' <summary>
    ''' Writing a slot through these properties changes neither its text, its time nor
    ''' myAlleKennungen, so the duplicate check in ASKennung and the removal in CheckAS do not see
    ''' the change.
    ''' </summary>
    Public Property AS1Kennung As String
        Get
            Return myAS1kennung
        End Get
        Set(value As String)
            myAS1kennung = value
        End Set
    End Property
    Public Property AS2Kennung As String
        Get
            Return myAS2kennung
        End Get
        Set(value As String)
            myAS2kennung = value
        End Set
    End Property
    Public Property AS3Kennung As String
        Get
            Return myAS3kennung
        End Get
        Set(value As String)
            myAS3kennung = value
        End Set
    End Property

    Public Property AS4Kennung As String
        Get
            Return myAS4kennung
        End Get
        Set(value As String)
            myAS4kennung = value
        End Set
    End Property

    Public Property AS5Kennung As String
        Get
            Return myAS5kennung
        End Get
        Set(value As String)
            myAS5kennung = value
        End Set
    End Property

    Public Property AS1Text As String
        Get
            Return myAS1Text
        End Get
        Set(value As String)
            myAS1Text = value
        End Set
    End Property
    Public Property AS2Text As String
        Get
            Return myAS2Text
        End Get
        Set(value As String)
            myAS2Text = value
        End Set
    End Property
    Public Property AS3Text As String
        Get
            Return myAS3Text
        End Get
        Set(value As String)
            myAS3Text = value
        End Set
    End Property

    Public Property AS4Text As String
        Get
            Return myAS4Text
        End Get
        Set(value As String)
            myAS4Text = value
        End Set
    End Property

    Public Property AS5Text As String
        Get
            Return myAS5Text
        End Get
        Set(value As String)
            myAS5Text = value
        End Set
    End Property


    ''' <summary>
    ''' Setting a time here moves the point at which CheckAS clears that slot.
    ''' </summary>
    Public Property AS1Zeit As Date
        Get
            Return myAS1Zeit
        End Get
        Set(value As Date)
            myAS1Zeit = value
        End Set
    End Property
    Public Property AS2Zeit As Date
        Get
            Return myAS2Zeit
        End Get
        Set(value As Date)
            myAS2Zeit = value
        End Set
    End Property
    Public Property AS3Zeit As Date
        Get
            Return myAS3Zeit
        End Get
        Set(value As Date)
            myAS3Zeit = value
        End Set
    End Property

    Public Property AS4Zeit As Date
        Get
            Return myAS4Zeit
        End Get
        Set(value As Date)
            myAS4Zeit = value
        End Set
    End Property

    Public Property AS5Zeit As Date
        Get
            Return myAS5Zeit
        End Get
        Set(value As Date)
            myAS5Zeit = value
        End Set
    End Property

    Public Property Zeit As Date
        Get
            Return myZeit
        End Get
        Set(value As Date)
            myZeit = value
        End Set
    End Property

    ''' <summary>
    ''' Codes longer than six characters are first looked up by the DME field of the DME array;
    ''' shorter codes, or long ones with no DME match, are looked up by the FME field of the FME
    ''' array. The first matching entry wins and "" is returned when nothing matches. For example
    ''' "1234567" is tried in DME and then FME, while "12345" is only tried in FME.
    ''' </summary>
    Private Function GetKennungText(Kennung As String) As String
        If Kennung.Length > 6 Then
            'gefragt ist ne Direktmobilisierung
            For i = LBound(DME) To UBound(DME)
                ' Array entries may be Nothing, so each one is checked before its field is read.
                If DME(i) IsNot Nothing Then
                    If DME(i).DME = Kennung Then
                        Return DME(i).Text
                    End If
                End If
            Next
        End If
        'ersma davon ausgehen, dass Funkmeldeempfang, besser sichern mit Hinweisausblendung Funkmeldeempfang!
        For i = LBound(FME) To UBound(FME)
            If FME(i) IsNot Nothing Then
                If FME(i).FME = Kennung Then
                    Return FME(i).Text
                End If
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Each of the five slots is checked on its own. An expired slot is emptied but not shifted, so
    ''' the next ASKennung call refills the lowest free slot first, which can put a newer code ahead
    ''' of older ones.
    ''' </summary>
    Public Sub CheckAS(Optional MaxAlter As Integer = 30 * 60)
        'Ziel AlarmStati nach einer gewissen Zeit zu löschen
        If MaxAlter < 2 Then MaxAlter = 30 * 60   '30 Minuten
        If myAS1kennung <> "" Then
            ' A slot is cleared only once its age is strictly above MaxAlter, so with the default
            ' a code exactly 1800 seconds old is still kept.
            If Now.Subtract(myAS1Zeit).TotalSeconds > MaxAlter Then
                ' Only the whole code and its "/" go: "/123/456" minus "123" gives "/456". The
                ' same code can then be stored again by ASKennung.
                myAlleKennungen = (myAlleKennungen & "/").Replace("/" & myAS1kennung & "/", "/").TrimEnd("/"c)   'alle verbrauchten raushämmern
                myAS1kennung = ""
                myAS1Text = ""
            End If
        End If

        If myAS2kennung <> "" Then
            If Now.Subtract(myAS2Zeit).TotalSeconds > MaxAlter Then
                ' Worked case with one code left: "/123" & "/" gives "/123/", the replace gives
                ' "/", and TrimEnd leaves "".
                myAlleKennungen = (myAlleKennungen & "/").Replace("/" & myAS2kennung & "/", "/").TrimEnd("/"c)   'alle verbrauchten raushämmern
                myAS2kennung = ""
                myAS2Text = ""
            End If
        End If

        If myAS3kennung <> "" Then
            If Now.Subtract(myAS3Zeit).TotalSeconds > MaxAlter Then
                myAlleKennungen = (myAlleKennungen & "/").Replace("/" & myAS3kennung & "/", "/").TrimEnd("/"c)   'alle verbrauchten raushämmern
                myAS3kennung = ""
                myAS3Text = ""
            End If
        End If

        If myAS4kennung <> "" Then
            If Now.Subtract(myAS4Zeit).TotalSeconds > MaxAlter Then
                myAlleKennungen = (myAlleKennungen & "/").Replace("/" & myAS4kennung & "/", "/").TrimEnd("/"c)   'alle verbrauchten raushämmern
                myAS4kennung = ""
                myAS4Text = ""
            End If
        End If

        If myAS5kennung <> "" Then
            If Now.Subtract(myAS5Zeit).TotalSeconds > MaxAlter Then
                myAlleKennungen = (myAlleKennungen & "/").Replace("/" & myAS5kennung & "/", "/").TrimEnd("/"c)   'alle verbrauchten raushämmern
                myAS5kennung = ""
                myAS5Text = ""
            End If
        End If

    End Sub

    ''' <summary>
    ''' The passed EC is written, not Me. Fields go in this order: tag, Aktiv, Zeit, StichwortID,
    ''' StichwortText, Text, Ort, StrasseNummer, Hausnummer, ZielPrecision, ZielN, ZielE,
    ''' MeldenderName, MeldenderTel. With the closing delimiter, Split gives 15 parts, the last one
    ''' empty. In the free-text fields the delimiter becomes "!" so each stays one part. Coordinates
    ''' are rounded to five decimals with a "." separator, e.g. 50.123456 gives "50.12346".
    ''' </summary>
    Public Function EinsatzClass2String(ByVal EC As EinsatzClass, ByVal Delimiter As String) As String
        Return ":EC:" & Delimiter &
            EC.Aktiv.ToString & Delimiter &
            EC.Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            EC.StichwortID & Delimiter &
            EC.StichwortText.Replace(Delimiter, "!") & Delimiter &
            EC.Text.Replace(Delimiter, "!") & Delimiter &
            EC.Ort.Replace(Delimiter, "!") & Delimiter &
            EC.StrasseNummer.Replace(Delimiter, "!") & Delimiter &
            EC.Hausnummer & Delimiter &
            EC.ZielPrecision.ToString & Delimiter &
            EC.ZielN.ToString("0.00000", New System.Globalization.CultureInfo("en-US")) & Delimiter &
            EC.ZielE.ToString("0.00000", New System.Globalization.CultureInfo("en-US")) & Delimiter &
            EC.MeldenderName.Replace(Delimiter, "!") & Delimiter &
            EC.MeldenderTel.Replace(Delimiter, "!") & Delimiter
    End Function


    ''' <summary>
    ''' Returns a new EinsatzClass with its initial values when sData has no delimiter, the tag is
    ''' not ":EC:" or there are fewer than 12 parts. Aktiv and ZielPrecision use Val, which reads
    ''' only a leading number and gives 0 for text. A Zeit that cannot be parsed as a de-DE date
    ''' makes DateTime.Parse throw to the caller.
    ''' </summary>
    Public Function String2EinsatzClass(ByVal sData As String, ByVal Delimiter As String) As EinsatzClass
        Dim myEC As New EinsatzClass
        If sData.Contains(Delimiter) Then
            Dim Parts() As String
            Parts = Split(sData, Delimiter)
            ' UBound above 10 means at least 12 parts, indices 0 to 11, enough for both
            ' coordinates.
            If Parts(0) = ":EC:" And UBound(Parts) > 10 Then
                myEC.Aktiv = Val(Parts(1))
                myEC.Zeit = DateTime.Parse(Parts(2), New Globalization.CultureInfo("de-DE"))
                myEC.StichwortID = Parts(3)
                myEC.StichwortText = Parts(4)
                myEC.Text = Parts(5)
                myEC.Ort = Parts(6)
                myEC.StrasseNummer = Parts(7)
                myEC.Hausnummer = Parts(8)
                myEC.ZielPrecision = Val(Parts(9))
                ' If TryParse fails, ZielN and ZielE are set to 0; parsing with en-US matches the
                ' "." written by EinsatzClass2String.
                Double.TryParse(Parts(10), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), myEC.ZielN)
                Double.TryParse(Parts(11), Globalization.NumberStyles.Any, New Globalization.CultureInfo("en-US"), myEC.ZielE)
                ' Name and telephone need at least 14 parts; a string with exactly 13 leaves both
                ' empty.
                If UBound(Parts) > 12 Then
                    myEC.MeldenderName = Parts(12)
                    myEC.MeldenderTel = Parts(13)
                End If
            End If
        End If
        Return myEC
    End Function

End Class

Public Class StichwortClass
    Public Code As String
    Public Klartext As String
    Public AF As String
End Class

''' <summary>
''' Status starts at 2 and all time fields start at the same fixed date, so a record that was never
''' updated still serializes to parseable dates.
''' </summary>
<Serializable()> Public Class FahrzeugClass
    Public FMS As String = ""
    Public ISSI1 As String = ""
    Public ISSI2 As String = ""
    Public ISSI3 As String = ""
    Public ISSI1name As String = ""
    Public ISSI2name As String = ""
    Public ISSI3name As String = ""
    Public Name As String = ""
    Public Status As Integer = 2
    Public ZeitStatus As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Position As System.Drawing.PointF
    Public ZeitPosition As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status1Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status2Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status3Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status4Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status6Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status7Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    Public Status8Zeit As DateTime = DateTime.Parse("01.01.2000 00:00:00")
    ''' <summary>
    ''' The passed Fahrzg is written, not Me. Status times go in the order 1, 2, 3, 4, 7, 8, 6,
    ''' which is the order in which String2FahrzeugClass reads indices 4 to 10, so both must change
    ''' together. No status 5 time exists.
    ''' </summary>
    Public Function FahrzeugClass2String(ByVal Fahrzg As FahrzeugClass, ByVal Delimiter As String) As String
        Return ":FZ:" & Delimiter &
            Fahrzg.FMS & Delimiter &
            Fahrzg.Status & Delimiter &
            Fahrzg.ZeitStatus.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status1Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status2Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status3Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status4Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status7Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status8Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter &
            Fahrzg.Status6Zeit.ToString(New System.Globalization.CultureInfo("de-DE")) & Delimiter
            '<- immer den Delimiter nicht vergessen (Abschluss)!!!
    End Function
    ''' <summary>
    ''' X and Y are rounded to six decimals with a "." separator. The time is written by ToBinary,
    ''' which keeps whether it is UTC or local, so String2FahrzeugClass can restore it with
    ''' FromBinary.
    ''' </summary>
    Public Function FahrzeugPos2String(ByVal Fahrzg As FahrzeugClass, ByVal Delimiter As String) As String
        Return ":FP:" & Delimiter &
            Fahrzg.FMS & Delimiter &
            Fahrzg.Position.X.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) & Delimiter &
            Fahrzg.Position.Y.ToString("0.000000", New System.Globalization.CultureInfo("en-US")) & Delimiter &
            Fahrzg.ZeitPosition.ToBinary.ToString & Delimiter
        '<- immer den Delimiter nicht vergessen (Abschluss)!!!
    End Function
    ''' <summary>
    ''' Reads either an ":FZ:" status record or an ":FP:" position record into a new FahrzeugClass;
    ''' any other tag, or no delimiter, returns the initial values.
    ''' </summary>
    Public Function String2FahrzeugClass(ByVal sData As String, ByVal Delimiter As String) As FahrzeugClass
        Dim myFahrzg As New FahrzeugClass
        If sData.Contains(Delimiter) Then
            Dim Parts() As String
            Parts = Split(sData, Delimiter)
            If Parts(0) = ":FZ:" And UBound(Parts) > 2 Then
                myFahrzg.FMS = Parts(1)
                myFahrzg.Status = Val(Parts(2))
                ' This parse is outside the Try, so a bad ZeitStatus throws to the caller. Inside
                ' the Try, a bad status time stops the remaining fields but keeps the ones already
                ' read. Fields of five characters or fewer, such as "", are skipped and keep their
                ' initial date.
                myFahrzg.ZeitStatus = DateTime.Parse(Parts(3), New Globalization.CultureInfo("de-DE"))
                Try
                    If UBound(Parts) > 3 Then
                        If Parts(4).Length > 5 Then
                            myFahrzg.Status1Zeit = DateTime.Parse(Parts(4), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 4 Then
                        If Parts(5).Length > 5 Then
                            myFahrzg.Status2Zeit = DateTime.Parse(Parts(5), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 5 Then
                        If Parts(6).Length > 5 Then
                            myFahrzg.Status3Zeit = DateTime.Parse(Parts(6), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 6 Then
                        If Parts(7).Length > 5 Then
                            myFahrzg.Status4Zeit = DateTime.Parse(Parts(7), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 7 Then
                        If Parts(8).Length > 5 Then
                            myFahrzg.Status7Zeit = DateTime.Parse(Parts(8), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 8 Then
                        If Parts(9).Length > 5 Then
                            myFahrzg.Status8Zeit = DateTime.Parse(Parts(9), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                    If UBound(Parts) > 9 Then
                        If Parts(10).Length > 5 Then
                            myFahrzg.Status6Zeit = DateTime.Parse(Parts(10), New Globalization.CultureInfo("de-DE"))
                        End If
                    End If
                Catch ex As Exception

                End Try
            End If
            ' Needs at least four parts so that both X and Y exist. Val reads "." as the decimal
            ' separator in any culture, matching the format of FahrzeugPos2String.
            If Parts(0) = ":FP:" And UBound(Parts) > 2 Then
                myFahrzg.FMS = Parts(1)
                myFahrzg.Position.X = Val(Parts(2))
                myFahrzg.Position.Y = Val(Parts(3))
                myFahrzg.ZeitPosition = DateTime.Now        'Fallback falls keine Zeitinfo drin steckt
                If UBound(Parts) >= 4 Then
                    ' If the fifth field is missing or zero, the arrival time set above is kept.
                    ' A local time's binary form is negative.
                    If Val(Parts(4)) <> 0 Then
                        ' ToLocalTime converts a UTC-kind time and leaves a local-kind time as it
                        ' is.
                        myFahrzg.ZeitPosition = DateTime.FromBinary(Val(Parts(4))).ToLocalTime
                    End If
                End If
            End If
        End If
        Return myFahrzg
    End Function

End Class

''' <summary>
''' ToString and New(String) are a matching pair: "TC" followed by Idx, Name, Mode, GSSI, GSSIname,
''' LIP, RC, HomeDisplay and CallOut, all joined with Delimiter2.
''' </summary>
Public Class TETRAgeraetClass
    Public Idx As Integer = 0
    Public Name As String = ""
    Public Mode As Integer = -1
    Public GSSI As String = ""
    Public GSSIname As String = ""
    Public LIP As Integer = 0
    Public RC As Integer = 0
    Public HomeDisplay As Integer = 0
    Public CallOut As Integer = 0

    Public Overrides Function ToString() As String
        Return "TC" & Delimiter2 & Idx.ToString & Delimiter2 & Name & Delimiter2 & Mode.ToString & Delimiter2 & GSSI & Delimiter2 & GSSIname & Delimiter2 & LIP.ToString & Delimiter2 & RC.ToString & Delimiter2 & HomeDisplay.ToString & Delimiter2 & CallOut.ToString
    End Function

    ''' <summary>
    ''' The tag in the first part is not checked. Idx is always read from the second part, Name to
    ''' RC need at least 8 parts, HomeDisplay at least 9 and CallOut at least 10, so shorter strings
    ''' keep the initial values for the missing fields.
    ''' </summary>
    Public Sub New(Value As String)
        If Value.Contains(Delimiter2) Then
            Dim Parts() As String = Split(Value, Delimiter2)
            Idx = Val(Parts(1))
            If UBound(Parts) > 6 Then
                Name = Parts(2)
                Mode = Val(Parts(3))
                GSSI = Parts(4)
                GSSIname = Parts(5)
                LIP = Val(Parts(6))
                RC = Val(Parts(7))
            End If
            If UBound(Parts) > 7 Then
                HomeDisplay = Val(Parts(8))
            End If
            If UBound(Parts) > 8 Then
                CallOut = Val(Parts(9))
            End If
        Else
            ' A string without Delimiter2 leaves Idx at 0, which the parameterless constructor
            ' also sets.
            Idx = 0     'ungültig
        End If
    End Sub
    Public Sub New()
        Idx = 0
    End Sub
End Class

Public Class HotkeyClass
    Public KeyCode As Integer
    Public Modifier As Integer
    Public Kennung As String
    Public Text As String
    Public Opt As Boolean = False

End Class

Public Class PersonalClass
    Public Name As String = ""
    Public Telefon As String = ""
    Public Bemerkung As String = ""
    Public GF As Integer = 0
    Public ZF As Integer = 0
    Public AGT As Integer = 0
    Public Fahrer As Integer = 0
    Public Unterwegs As Integer = 0
    Public Zeit As Date 'letzte Alarmierung des Personals
End Class
''' <summary>
''' GetKennungText matches codes against FME and returns Text from the first matching entry.
''' </summary>
Public Class FMEClass
    Public FME As String
    Public Text As String = ""
    Public Prio As Integer = 1

End Class

''' <summary>
''' GetKennungText matches codes longer than six characters against DME and returns Text from the
''' first matching entry.
''' </summary>
Public Class DMEClass
    Public DME As String
    Public Text As String
    Public Prio As Integer
End Class

Public Class HausNrClass
    Public Ort As String
    Public Strasse As String
    Public Nr1 As Integer
    Public Nr2 As Integer
    Public Zusatz As String
    Public Nord As Double
    Public Ost As Double
End Class

Public Class PosClass
    Public Nord As Double = 0   '(lt. DOP 16 Stellen; damit DIN genau)
    Public Ost As Double = 0    '(lt. DOP 16 Stellen; damit DIN genau)
    Public Precision As Integer = 0
End Class

Public Class ObjektInfoClass
    Public Suche1 As String
    Public Suche2 As String
    Public Info1 As String
    Public Info2 As String
End Class

Public Class TerminClass
    Public DatumStart As Date
    Public DatumEnde As Date
    Public Text As String
    Public Beschreibung As String
    Public Ort As String
End Class
Public Class EinsatzTelegrammClass
    Public Zeit As Date
    Public OrtStrasse As String
    Public Text As String
    Public Ziel As String
    Public FMS As String
    Public StichwortID As String
    Public StichwortText As String
End Class
'+++++++++  G A U S S   -   K R Ü G E R   +++++++++++++++++++++++++++++++++++++++++++++++++++++++

Public Class GKclass
    ''' <summary>
    ''' hw is the northing and rw the easting, both in metres; Lat and Lon are returned in degrees
    ''' through ByRef. The digits above the millions in rw give the strip number, and the strip's
    ''' central meridian is that number times 3 degrees.
    ''' </summary>
    Shared Sub gauss_krueger_nach_geographisch(ByVal hw As Double, ByVal rw As Double, ByRef Lat As Double, ByRef Lon As Double)
        Dim rechtsOffset As Double
        Dim elliptizitaet_quadrat As Double = 0.0067192188
        Dim radius_a As Double = 6398786.849
        Dim dp As Double
        Dim dp2 As Double
        Dim Radius_nullkreis As Double
        Dim phi As Double
        Dim b As Double
        Dim Eta2 As Double
        Dim QuerRadius As Double
        Dim TanPhi As Double
        Dim n2 As Double
        Dim breite As Double
        Dim Laenge As Double
        ' Example: rw = 3512345 gives streifen 3, a central meridian of 9 degrees, and
        ' rechtsOffset = 3512345 - 3000000 - 500000 = 12345 metres east of it.
        Dim streifen As Integer = Convert.ToInt32(Math.Floor(rw / 1000000))
        rechtsOffset = rw - streifen * 1000000 - 500000
        dp = hw / 10000855.7646
        dp2 = dp * dp
        ' A series in the scaled northing dp gives the latitude at the central meridian for this
        ' northing; after dividing by 3600 and then by the degrees-per-radian factor, phi is in
        ' radians for Cos and Tan below.
        Radius_nullkreis = (325632.08677 * dp * ((((((5.62025000000000E-06 * dp2 - 0.0000436398) * dp2 + 0.00022976983) * dp2 - 0.00113566119) * dp2 + 0.00424914906) * dp2 - 0.00831729565) * dp2 + 1)) / 3600
        phi = Radius_nullkreis / 57.29577951308232
        b = Math.Cos(phi)
        Eta2 = elliptizitaet_quadrat * (b * b)
        QuerRadius = radius_a / Math.Sqrt(1 + Eta2)
        TanPhi = Math.Tan(phi)
        n2 = rechtsOffset / QuerRadius
        ' The latitude is corrected from phi by even powers of the scaled east offset n2; a point
        ' on the central meridian (n2 = 0) keeps phi.
        breite = phi - n2 * n2 * TanPhi * (1 + Eta2) / 2 + n2 * n2 * n2 * n2 * TanPhi * (5 + 3 * TanPhi * TanPhi + 6 * Eta2 - 6 * Eta2 * TanPhi * TanPhi) / 24
        breite *= 57.29577951308232
        ' The longitude series uses odd powers of n2, is divided by cos(phi) and is then added to
        ' the strip's central meridian, e.g. 9 degrees for strip 3.
        Laenge = (n2 - n2 * n2 * n2 * (1 + 2 * TanPhi * TanPhi + Eta2) / 6 + n2 * n2 * n2 * n2 * n2 * (1 + 28 * TanPhi * TanPhi + 24 * TanPhi * TanPhi * TanPhi * TanPhi) / 120) * 57.29577951308232 / b + streifen * 3
        Lat = breite
        Lon = Laenge
    End Sub
    ''' <summary>
    ''' Takes longitude first and latitude second, both in degrees, and returns them the same way
    ''' through lg and bg. The point is turned into Cartesian X, Y, Z on the ellipsoid given by
    ''' maj_axis and e_quadrat at zero height, moved by the seven parameters, and turned back into
    ''' latitude and longitude on the ellipsoid given by maj_axis_get and flat_get. Height is not
    ''' carried through.
    ''' </summary>
    Shared Sub HelmertTransformation(ByVal in_lg As Double, ByVal in_bg As Double, ByRef lg As Double, ByRef bg As Double)
        Dim Nenner As Double
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
        Dim X2 As Double
        Dim Y2 As Double
        Dim rres As Double
        Dim Z2 As Double
        Dim altdVorher As Double
        Dim bgd As Double
        Dim altd As Double
        Dim lgd As Double
        Dim e_quadrat As Double
        Dim maj_axis As Double
        Dim xd As Double
        Dim yaw As Double
        Dim pitch As Double
        Dim roll As Double
        Dim t_x As Double
        Dim t_y As Double
        Dim t_z As Double
        Dim maj_axis_get As Double
        Dim flat_get As Double
        maj_axis = 6377397.155
        e_quadrat = 0.00667437222962943
        xd = 0.00000982
        pitch = -0.00000716069806998785
        roll = 0.000000356822869296619
        yaw = 0.00000706858347057704
        t_x = 591.28
        t_y = 81.35
        t_z = 396.39
        maj_axis_get = 6378137
        flat_get = 0.0066943799
        bgd = (in_bg / 180) * Math.PI
        lgd = (in_lg / 180) * Math.PI
        ' Nenner ends as the prime vertical radius a / Sqrt(1 - e² sin²(latitude)) for the source
        ' ellipsoid.
        Nenner = e_quadrat * (Math.Sin(bgd)) * (Math.Sin(bgd))
        Nenner = 1 - Nenner
        Nenner = Math.Sqrt(Nenner)
        Nenner = maj_axis / Nenner
        X = Nenner * Math.Cos(bgd) * Math.Cos(lgd)
        Y = Nenner * Math.Cos(bgd) * Math.Sin(lgd)
        Z = Nenner * (1 - e_quadrat) * Math.Sin(bgd)
        ' X2, Y2 and Z2 hold the shifted X, Y and Z. xd is the scale change, yaw, pitch and roll
        ' are small rotation angles in radians, and t_x, t_y, t_z are shifts in metres.
        X2 = (1 + xd) * X + yaw * Y - roll * Z + t_x
        Y2 = -yaw * X + (1 + xd) * Y + pitch * Z + t_y
        Z2 = roll * X - pitch * Y + (1 + xd) * Z + t_z
        ' Atan of the ratio only yields longitudes between -90 and 90 degrees, since the sign of
        ' X2 is not used.
        lgd = Math.Atan(Y2 / X2)
        altd = X2 * X2 + Y2 * Y2
        altd = Math.Sqrt(altd)
        altd = Z2 / altd
        altd = Math.Atan(altd)
        ' The latitude is found by fixed-point iteration: the first estimate is Atan(Z2 /
        ' horizontal distance), and each pass recomputes the radius from the previous latitude
        ' until two passes differ by less than 1.0E-15 radians.
        altdVorher = 99999999.0#
        Do
            altdVorher = altd
            Nenner = (Math.Sin(altd))
            Nenner = 1 - flat_get * Nenner * Nenner
            Nenner = Math.Sqrt(Nenner)
            Nenner = maj_axis_get / Nenner
            altd = X2 * X2 + Y2 * Y2
            altd = Math.Sqrt(altd)
            ' Uses the previous latitude estimate and the radius of the target ellipsoid to get
            ' the next estimate.
            rres = (Math.Atan((Z2 + (flat_get * Nenner * (Math.Sin(altdVorher)))) / altd))
            altd = rres
        Loop While Math.Abs(altd - altdVorher) >= 1.0E-15
        ' Both results are converted from radians back to degrees before being returned.
        bg = (altd / Math.PI) * 180
        lg = (lgd / Math.PI) * 180
    End Sub
End Class
