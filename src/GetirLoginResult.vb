Public Class GetirLoginResult
    Public Property restaurantId As String
    Public Property token As String
    ''' <summary>
    ''' Defaults to creation time, and Init compares it with now to decide whether to reuse the
    ''' token.
    ''' </summary>
    Public Property changedAt As DateTime = DateTime.Now
End Class
