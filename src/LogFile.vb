' Writes error reports from SQL exceptions, general exceptions or plain text into text files under
' a Log folder, through one shared instance created lazily under a lock. Each Log overload builds
' its message in a StringBuilder, adds the location, the current time and the user name from
' Sabitler, and hands it to WriteToFile. WriteToFile appends the message and a separator line.
' Every overload returns False and runs under On Error Resume Next, so a failure while logging
' does not reach the caller.
Imports System.Text

Public Class LogFile


    Private Shared _instance As LogFile
    ''' <summary>
    ''' Guards the lazy creation in GetInstance, so concurrent first calls end up sharing one
    ''' instance.
    ''' </summary>
    Private Shared ReadOnly [Lock] = New Object()

    Public Shared ReadOnly Property GetInstance As LogFile
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New LogFile()
                End If
            End SyncLock

            Return _instance

        End Get
    End Property

    ''' <summary>
    ''' Private, so GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' One block per SqlError, each ending in a line break. Always returns False, so callers
    ''' can pass it through as a failed result.
    ''' </summary>
    Public Function Log(ex As SqlClient.SqlException, Optional nerden As String = "") As Boolean

        ' From here on, a failing statement is skipped and execution goes on with the next one, so
        ' a bad error entry or a failed write never throws.
        On Error Resume Next

        Dim msg As New StringBuilder

        With ex
            For i As Integer = 0 To .Errors.Count - 1
                With .Errors(i)
                    msg.Append("Message: " & .Message & vbNewLine & _
                               "LineNumber : " & .LineNumber & vbNewLine & _
                               "Source     : " & .Source & vbNewLine & _
                               "Procedure  : " & .Procedure & vbNewLine)
                End With
            Next i
        End With

        msg.Append("Yer   : " & nerden & vbNewLine & _
                   "Zaman : " & Date.Now & vbNewLine & _
                   KullaniciAdi)

        WriteToFile(msg)

        Return False

    End Function

    Public Function Log(ex As Exception, Optional nerden As String = "") As Boolean

        On Error Resume Next

        Dim msg As New StringBuilder


        msg.Append("Message: " & ex.Message)

        ' Only two levels of inner exceptions are reported, and any deeper ones are left out.
        If Not IsNothing(ex.InnerException) Then

            msg.Append(vbNewLine)
            msg.Append("InnerException: " & ex.InnerException.Message)

            If Not IsNothing(ex.InnerException.InnerException) Then

                msg.Append(vbNewLine)
                msg.Append("InnerException.InnerException: " & ex.InnerException.InnerException.Message)

            End If

        End If


        msg.Append(vbNewLine)
        msg.Append("Zaman : " & Date.Now)
        msg.Append(vbNewLine)
        msg.Append("Yer   : " & nerden)
        msg.Append(vbNewLine)
        msg.Append("KullaniciAdi : " & KullaniciAdi)

        WriteToFile(msg)

        Err.Clear()
        Return False

    End Function

    ''' <summary>
    ''' hatan is only read here, never assigned, even though it is passed ByRef.
    ''' </summary>
    Public Function Log(ByRef hatan As String, Optional nerden As String = "") As Boolean

        On Error Resume Next

        Dim msg As New StringBuilder
        msg.Append("Message: " & hatan & vbNewLine &
                   "Yer   : " & nerden & vbNewLine &
                   "Zaman : " & Date.Now & vbNewLine &
                   KullaniciAdi)

        WriteToFile(msg)
        Return False

    End Function

    ''' <summary>
    ''' Creates the Log folder when it is missing, then opens the file named from ErrorFileHarfi and
    ''' Conv.CDateToString_ of the current time. FileMode.Append creates the file if it is absent
    ''' and otherwise adds to its end, so entries pile up one after another, each closed by the
    ''' separator line.
    ''' </summary>
    Private Sub WriteToFile(msg As StringBuilder)

        Dim yol As String

        If Not System.IO.Directory.Exists(GetPath("Log\")) Then
            System.IO.Directory.CreateDirectory(GetPath("Log\"))
        End If

        yol = GetPath("Log\" & ErrorFileHarfi & Conv.CDateToString_(Date.Now.ToString) & ".txt")

        Using fs As New IO.FileStream(yol, IO.FileMode.Append, IO.FileAccess.Write)
            Using st As New IO.StreamWriter(fs)
                st.Write(msg.ToString)
                st.Write("================================================" & vbNewLine)
            End Using
        End Using

    End Sub


End Class
