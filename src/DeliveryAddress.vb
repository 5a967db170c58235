''' <summary>
''' All fields are strings, so apartment, floor and door numbers are kept as text exactly as
''' received.
''' </summary>
Public Class DeliveryAddress
    Public Property id As String
    Public Property address As String
    Public Property aptNo As String
    Public Property floor As String
    Public Property doorNo As String
    Public Property description As String
End Class
