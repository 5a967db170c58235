Imports System.Configuration
''' <summary>
''' Sign-in data is read once from the app configuration into a lazily created, lock-guarded shared
''' instance.
''' </summary>
Public Class GetirLoginModel
    Public LoginInfo As GetirLooginInfo
    ''' <summary>
    ''' Stays True unless reading the configuration throws. For example, a missing "getir" key makes
    ''' ToString throw on Nothing.
    ''' </summary>
    Public Tanimli As Boolean = True

    Private Shared _instance As GetirLoginModel
    Private Shared ReadOnly Lock As New Object()

    Private Sub New()
        Try
            Dim restaurantSecretKey = ConfigurationManager.AppSettings("getir").ToString()
            ' An empty value leaves LoginInfo as Nothing while Tanimli stays True.
            If restaurantSecretKey.NotEmpty() Then
                LoginInfo = New GetirLooginInfo() With {
                    .restaurantSecretKey = restaurantSecretKey
                }
            End If
        Catch ex As Exception
            LoginInfo = Nothing
            Tanimli = False
        End Try
    End Sub

    Public Shared ReadOnly Property GetInstance() As GetirLoginModel
        Get
            SyncLock Lock
                If IsNothing(_instance) Then
                    _instance = New GetirLoginModel()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property


End Class
