''' <summary>
''' Picks the gateway base address: development when the trimmed app secret key equals a fixed
''' placeholder, otherwise production.
''' </summary>
Module GetirPath
    Public Function GetGetirPath() As String
        Dim path As String
        If New GetirLooginInfo().appSecretKey.Trim() = "YOUR_DEVELOPMENT_APP_SECRET_KEY" Then
            path = "https://food-external-api-gateway.development.getirapi.com"
        Else
            path = "https://food-external-api-gateway.getirapi.com"
        End If
        Return path
    End Function
End Module
