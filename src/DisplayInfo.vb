''' <summary>
''' Name and Title each hold one tr/en string pair, and Options holds a tr/en pair of string lists;
''' DisplayInfo groups a Title with Options.
''' </summary>
Public Class Name
    Public Property tr As String
    Public Property en As String
End Class
Public Class Title
    Public Property tr As String
    Public Property en As String
End Class
Public Class Options
    Public Property tr As List(Of String)
    Public Property en As List(Of String)
End Class
Public Class DisplayInfo
    Public Property title As Title
    Public Property options As Options
End Class
