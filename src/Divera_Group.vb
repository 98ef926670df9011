''' <summary>
''' Plain record pairing a group's string id with its name and ric.
''' </summary>
Public Class Divera_Group
    Public id As String
    Public name As String
    Public ric As String
End Class
