Partial Public Class Form1

    ' TODO Mail, Telegram and actions on a new incident: the missing MailBodyFromEinsatz
    Private Function MailBodyFromEinsatz(ByVal EDMail As EDokuClass, ByVal MailOpt As MailOptionen) As String
        Return ""
    End Function

End Class
