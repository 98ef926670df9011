''' <summary>
''' Plain data holder for one alarm record, with public fields and no logic.
''' </summary>
Public Class Divera_Einsatz
    Public id As Integer
    Public foreign_id As String
    Public title As String
    Public text As String
    Public address As String
    ''' <summary>
    ''' Coordinates default to 0.0, so an unset position reads as 0, 0.
    ''' </summary>
    Public lat As Double = 0.0
    Public lng As Double = 0.0
    Public priority As Integer
    Public notification_type As Integer
    Public cluster As List(Of Integer)
    Public vehicle As List(Of Integer)
    Public group As List(Of String)
    Public user_cluster_relation As List(Of Integer)
    Public ts_create As Integer
    Public ts_update As Integer
End Class
