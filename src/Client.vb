''' <summary>
''' location and deliveryAddress nest the Location and DeliveryAddress types and stay Nothing when
''' absent. The phone numbers are three separate strings.
''' </summary>
Public Class Client
    Public Property id As String
    Public Property name As String
    Public Property location As Location
    Public Property clientPhoneNumber As String
    Public Property clientUnmaskedPhoneNumber As String
    Public Property contactPhoneNumber As String
    Public Property deliveryAddress As DeliveryAddress
End Class
