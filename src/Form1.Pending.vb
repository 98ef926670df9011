Partial Public Class Form1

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
