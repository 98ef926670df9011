''' <summary>
''' Holds one unit's strength, section, FMS value, info, distance and status times, and writes them
''' as a single Delimiter2-separated line; every status time starts at a fixed placeholder date
''' parsed with CDate.
''' </summary>
Public Class EinheitWSclass
    Public Name As String = ""
    Public Staerke As String = ""
    Public Abschnitt As String = ""
    Public FMS As String = ""
    Public Info As String = ""
    Public Km As String = ""
    Public ImEinsatz As Integer = 0
    Public AGT As String = ""
    Public DT_S1 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S2 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S3 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S4 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S6 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S7 As Date = CDate("01.01.2000 00:00:00")
    Public DT_S8 As Date = CDate("01.01.2000 00:00:00")
    Public DT_Zugeteilt As Date = CDate("01.01.2000 00:00:00")
    Public DT_Uebermittelt As Date = CDate("01.01.2000 00:00:00")
    ''' <summary>
    ''' Writes sixteen fields in a fixed order with times passed through XDate: S3, S4, S1, S2, S7
    ''' and S8 come before the assignment times, AGT and S6 come last, and ImEinsatz is not written.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Name & Delimiter2 & Staerke & Delimiter2 & Abschnitt & Delimiter2 & FMS & Delimiter2 & Info & Delimiter2 & Km & Delimiter2 & XDate(DT_S3) & Delimiter2 & XDate(DT_S4) & Delimiter2 & XDate(DT_S1) & Delimiter2 & XDate(DT_S2) & Delimiter2 & XDate(DT_S7) & Delimiter2 & XDate(DT_S8) & Delimiter2 & XDate(DT_Zugeteilt) & Delimiter2 & XDate(DT_Uebermittelt) & Delimiter2 & AGT & Delimiter2 & XDate(DT_S6)
    End Function
End Class
