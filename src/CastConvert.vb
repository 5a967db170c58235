''' <summary>
''' Process-wide singleton for the tolerant conversions that Sabitler and LogFile use: a value that
''' does not convert gives the caller's default instead of an exception.
''' </summary>
Friend Class CastConvert

    Private Shared _instance As CastConvert
    Private Shared ReadOnly [Lock] As New Object()

    Public Shared ReadOnly Property GetInstance As CastConvert
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New CastConvert()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property

    Private Sub New()
    End Sub

    Public Function CInt_(value As Object, varsayilan As Integer) As Integer
        Dim sonuc As Integer
        If Integer.TryParse(Convert.ToString(value), sonuc) Then
            Return sonuc
        End If
        Return varsayilan
    End Function

    ''' <summary>
    ''' Reads a date text in the current culture and gives its day as yyyyMMdd, which is safe in a
    ''' file name; a text that is not a date gives String.Empty.
    ''' </summary>
    Public Function CDateToString_(tarih As String) As String
        Dim gun As Date
        If Date.TryParse(tarih, gun) Then
            Return gun.ToString("yyyyMMdd")
        End If
        Return String.Empty
    End Function

End Class
