Imports System.Data.SqlClient
Imports Dapper

''' <summary>
''' One answer of DataLayer. A failed call comes back with IsError and ErrorMessage set, never as an
''' exception, because Async Subs call DataLayer and could not catch it.
''' </summary>
Public Class DataSonuc(Of T)
    Implements IDisposable

    Public Value As T
    Public IsError As Boolean
    Public ErrorMessage As String = String.Empty

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class

''' <summary>
''' Process-wide singleton that runs the SQL it is given, as it is, on Sabitler.ConnectionString.
''' Each call opens its own connection, so the pool hands them out.
''' </summary>
Public Class DataLayer

    Private Shared _instance As DataLayer
    Private Shared ReadOnly [Lock] As New Object()

    Public Shared ReadOnly Property GetInstance As DataLayer
        Get
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New DataLayer()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property

    Private Sub New()
    End Sub

    Public Function IsConnetDatabase() As DataSonuc(Of Boolean)
        Return Calistir(Function(con) True, "DataLayer.IsConnetDatabase")
    End Function

    ''' <summary>
    ''' Value is the count of rows that the statement changed.
    ''' </summary>
    Public Function SaveRow(sql As String) As DataSonuc(Of Integer)
        Return Calistir(Function(con) con.Execute(sql), "DataLayer.SaveRow : " & sql)
    End Function

    ''' <summary>
    ''' The first column of the first row; no row gives 0.
    ''' </summary>
    Public Function GetInt(sql As String) As DataSonuc(Of Integer)
        Return Calistir(Function(con) con.ExecuteScalar(Of Integer)(sql), "DataLayer.GetInt : " & sql)
    End Function

    ''' <summary>
    ''' The first column of the first row; no row gives False.
    ''' </summary>
    Public Function GetBoolen(sql As String) As DataSonuc(Of Boolean)
        Return Calistir(Function(con) con.ExecuteScalar(Of Boolean)(sql), "DataLayer.GetBoolen : " & sql)
    End Function

    Private Function Calistir(Of T)(islem As Func(Of SqlConnection, T), nerden As String) As DataSonuc(Of T)
        Dim sonuc As New DataSonuc(Of T)
        Try
            Using con As New SqlConnection(ConnectionString)
                con.Open()
                sonuc.Value = islem(con)
            End Using
        Catch ex As SqlException
            sonuc.IsError = True
            sonuc.ErrorMessage = ex.Message
            LogFile.GetInstance.Log(ex, nerden)
        Catch ex As Exception
            sonuc.IsError = True
            sonuc.ErrorMessage = ex.Message
            LogFile.GetInstance.Log(ex, nerden)
        End Try
        Return sonuc
    End Function

End Class
