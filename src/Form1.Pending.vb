Partial Public Class Form1

    ' TODO Divera: alarm polling, unit data and the socket link
    Private Function GETHTTPstring(ByVal URL As String, ByVal TimeoutMs As Integer) As String
        Return ""
    End Function

    ' TODO Divera: alarm polling, unit data and the socket link
    Private Sub GetDiveraEinsatz(ByVal DiveraKey As String, ByVal GruppeID As String)
    End Sub

    ' TODO Divera: alarm polling, unit data and the socket link
    Private Sub GetDiveraAllData(ByVal DiveraKey As String)
    End Sub

    ' TODO Divera: alarm polling, unit data and the socket link
    Private Sub ProcDiveraEinsatzDataLast(ByVal S As String, ByVal URL As String, ByVal GrPri As String, ByVal GrRW As String, ByVal GrRO As String)
    End Sub

    ' TODO FeuerSoftware and eMonitor polling, XML folder import and auto file
    Private Sub GetFeuerSoftwareEinsatz()
    End Sub

    ' TODO FeuerSoftware and eMonitor polling, XML folder import and auto file
    Private Sub ProcFSResult(ByVal S As String)
    End Sub

    ' TODO FeuerSoftware and eMonitor polling, XML folder import and auto file
    Private Sub ProcXMLeMonitorEinsatz(ByVal XEinsatz As String, ByVal EMoniIndex As Integer)
    End Sub

    ' TODO Mail, Telegram and actions on a new incident: the missing MailBodyFromEinsatz
    Private Function MailBodyFromEinsatz(ByVal EDMail As EDokuClass, ByVal MailOpt As MailOptionen) As String
        Return ""
    End Function

End Class
