''' <summary>
''' Courier details held on an order: id, numeric status, name, location.
''' </summary>
Public Class Courier
    Public Property id As String
    Public Property status As Integer
    Public Property name As String
    Public Property location As Location
End Class
