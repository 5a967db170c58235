''' <summary>
''' Serialized as the JSON body of auth/login, so the field names become the JSON keys.
''' </summary>
Public Class GetirLooginInfo
    Public appSecretKey As String = "YOUR_APP_SECRET_KEY"
    Public restaurantSecretKey As String
End Class
