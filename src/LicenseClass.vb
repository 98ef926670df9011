''' <summary>
''' Stand-in for the licence decoder, which is not part of these sources; its key format is
''' unknown. It accepts no key: whatever LizenzKey is set to, the licence stays expired, so the
''' program runs as the demo and ends after its demo run time. The unlicensed demo allows
''' MaxConnections client logins.
''' </summary>
Public Class LicenseClass
    Public LizenzKey As String = ""
    Public ReadOnly Name As String = ""
    Public ReadOnly ProgramID As Integer = 0
    Public ReadOnly MaxConnections As Integer = 3
    Public ReadOnly Expiration As Date = Date.MinValue
    Public Expired As Boolean = True
End Class
