''' <summary>
''' Holds a cancellation note and the id of the chosen cancel reason.
''' </summary>
Public Class CancelBody

    Property cancelNote As String
    Property cancelReasonId As String

End Class
