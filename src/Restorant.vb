''' <summary>
''' Holds a restaurant's id, name, status, average preparation time and courier availability.
''' </summary>
Public Class Restorant

    Property id As String
    Property averagePreparationTime As Int32
    Property status As Int32
    Property isCourierAvailable As Boolean
    Property name As String

End Class
