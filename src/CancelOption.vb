''' <summary>
''' Pairs an option id with its message text, both plain strings.
''' </summary>
Public Class CancelOption

    Property id As String
    Property message As String

End Class
