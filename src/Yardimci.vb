Imports System.Runtime.CompilerServices

''' <summary>
''' Small helpers that every file calls unqualified or as extensions.
''' </summary>
Module Yardimci

    ''' <summary>
    ''' Nothing, empty and blank texts count as empty.
    ''' </summary>
    <Extension()>
    Public Function IsEmpty(deger As String) As Boolean
        Return String.IsNullOrWhiteSpace(deger)
    End Function

    <Extension()>
    Public Function NotEmpty(deger As String) As Boolean
        Return Not String.IsNullOrWhiteSpace(deger)
    End Function

    ''' <summary>
    ''' A number is empty when it is 0, its Nothing value.
    ''' </summary>
    Public Function NotEmpty(deger As Integer) As Boolean
        Return deger <> 0
    End Function

    ''' <summary>
    ''' A path under the program's own folder; the Windows separator in relative becomes the
    ''' platform's.
    ''' </summary>
    Public Function GetPath(relative As String) As String
        Return IO.Path.Combine(AppContext.BaseDirectory, relative.Replace("\"c, IO.Path.DirectorySeparatorChar))
    End Function

End Module
