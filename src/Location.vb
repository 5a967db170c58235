''' <summary>
''' Coordinates are kept as Double; Client.location holds this type.
''' </summary>
Public Class Location
    Public Property lat As Double
    Public Property lon As Double
End Class
