''' <summary>
''' Plain record tying a Byte status and a timestamp to a vehicle.
''' </summary>
Public Class FS_StatusModel
    Public Property VehicleId As Integer
    Public Property RadioIdentifier As String
    Public Property Status As Byte
    Public Property Timestamp As DateTime
End Class
