''' <summary>
''' A copy of EinheitWSclass that holds every status time as year-first text instead of a Date. The
''' copying constructor converts each time from an EinheitWSclass. ToString parses the times back
''' with CDate and writes the same sixteen Delimiter2-separated fields in the same order as
''' EinheitWSclass.ToString.
''' </summary>
Public Class EinheitWSclassStr
    Public Name As String = ""
    Public Staerke As String = ""
    Public Abschnitt As String = ""
    Public FMS As String = ""
    Public Info As String = ""
    Public Km As String = ""
    Public ImEinsatz As Integer = 0
    Public AGT As String = ""
    Public DT_S1 As String = "2000-01-01T00:00:00"
    Public DT_S2 As String = "2000-01-01T00:00:00"
    Public DT_S3 As String = "2000-01-01T00:00:00"
    Public DT_S4 As String = "2000-01-01T00:00:00"
    Public DT_S6 As String = "2000-01-01T00:00:00"
    Public DT_S7 As String = "2000-01-01T00:00:00"
    Public DT_S8 As String = "2000-01-01T00:00:00"
    Public DT_Zugeteilt As String = "2000-01-01T00:00:00"
    Public DT_Uebermittelt As String = "2000-01-01T00:00:00"

    Public Sub New(ByVal E As EinheitWSclass)
        Name = E.Name
        Staerke = E.Staerke
        Abschnitt = E.Abschnitt
        FMS = E.FMS
        Info = E.Info
        Km = E.Km
        ImEinsatz = E.ImEinsatz
        AGT = E.AGT
        ' The K specifier appends the UTC offset for local times, Z for UTC and nothing for
        ' unspecified kinds, so the text depends on the Kind of the source value.
        DT_S1 = E.DT_S1.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S2 = E.DT_S2.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S3 = E.DT_S3.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S4 = E.DT_S4.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S6 = E.DT_S6.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S7 = E.DT_S7.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_S8 = E.DT_S8.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_Zugeteilt = E.DT_Zugeteilt.ToString("yyyy-MM-ddTHH:mm:ssK")
        DT_Uebermittelt = E.DT_Uebermittelt.ToString("yyyy-MM-ddTHH:mm:ssK")
    End Sub
    ''' <summary>
    ''' Leaves every field at its default, including the placeholder times.
    ''' </summary>
    Public Sub New()
    End Sub
    Public Overrides Function ToString() As String
        ' Each time string goes through CDate before XDate, so any time text that CDate cannot
        ' read makes ToString throw.
        Return Name & Delimiter2 & Staerke & Delimiter2 & Abschnitt & Delimiter2 & FMS & Delimiter2 & Info & Delimiter2 & Km & Delimiter2 & XDate(CDate(DT_S3)) & Delimiter2 & XDate(CDate(DT_S4)) & Delimiter2 & XDate(CDate(DT_S1)) & Delimiter2 & XDate(CDate(DT_S2)) & Delimiter2 & XDate(CDate(DT_S7)) & Delimiter2 & XDate(CDate(DT_S8)) & Delimiter2 & XDate(CDate(DT_Zugeteilt)) & Delimiter2 & XDate(CDate(DT_Uebermittelt)) & Delimiter2 & AGT & Delimiter2 & XDate(CDate(DT_S6))
    End Function
End Class
