''' <summary>
''' Raised to the calling program when the library can't go on, such as SetConfig without a
''' database.
''' </summary>
Public Class UtilityException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class
