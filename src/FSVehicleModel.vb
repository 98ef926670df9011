''' <summary>
''' Plain vehicle record built from auto-properties, with no logic.
''' </summary>
Public Class FSVehicleModel
    Public Property Id As Integer
    Public Property PlaceName As String
    Public Property OrganizationCallSign As String
    ''' <summary>
    ''' Nullable Byte: it may be absent, and holds only 0 to 255 when set; Subdivision below works
    ''' the same way.
    ''' </summary>
    Public Property LocationIdentificationNumber As Nullable(Of Byte)
    Public Property VehicleIdentifier As String
    Public Property Subdivision As Nullable(Of Byte)
    Public Property Description As String
    Public Property Crew As Integer
    Public Property SiteId As Integer
    Public Property Phone As String
    Public Property RadioIdentifier As String
End Class
