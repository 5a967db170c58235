Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

''' <summary>
''' Keeps one shared sign-in state for the process: Init refreshes it, and GetirMenu reads Login and
''' IsError after awaiting Init.
''' </summary>
Public Class GetirLogin
    Private Shared _instance As GetirLogin
    Private Shared ReadOnly Lock As New Object()
    Private Shared ReadOnly InitLock As New Threading.SemaphoreSlim(1, 1)
    Public Login As GetirLoginResult
    Public IsError As String
    Private Sub New()
    End Sub

    ''' <summary>
    ''' The check and the creation happen inside the same lock, so concurrent first calls build only
    ''' one instance and share one cached token.
    ''' </summary>
    Public Shared ReadOnly Property GetInstance() As GetirLogin
        Get
            SyncLock Lock
                If IsNothing(_instance) Then
                    _instance = New GetirLogin()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Exits early when the configuration is undefined or the cached token is under 50 minutes old.
    ''' Otherwise it posts LoginInfo to auth/login and replaces Login.
    ''' </summary>
    Public Async Function Init() As Task
        Dim s = String.Empty
        ' One Init at a time, so a second caller waits for the sign-in under way instead of
        ' clearing Login and signing in again.
        Await InitLock.WaitAsync()
        Try
            IsError = String.Empty
            If Not GetirLoginModel.GetInstance.Tanimli Then
                IsError = "App.config te getir bilgileri tanimsiz"
                LogFile.GetInstance.Log(IsError, "GetirLogin")
                Login = Nothing
                Exit Function
            End If
            If Not IsNothing(Login) Then
                ' changedAt is set when the result is deserialized. A token taken at 10:00:00 is
                ' reused at 10:49:00 (49) and renewed at 10:50:00 (50).
                If DateDiff(DateInterval.Minute, Login.changedAt, DateTime.Now) < 50 Then
                    Exit Function
                End If
                ' Cleared before the request so that any non-OK response leaves Login as Nothing.
                Login = Nothing
            End If
            Dim content = New StringContent(JsonConvert.SerializeObject(GetirLoginModel.GetInstance.LoginInfo), System.Text.Encoding.UTF8, "application/json")
            Using client = New HttpClient()
                '' Kimlik doğrulama token alinir
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                client.BaseAddress = New Uri(GetirPath.GetGetirPath())
                Dim response As HttpResponseMessage = Await client.PostAsync("auth/login", content)
                s = Await response.Content.ReadAsStringAsync()
                If response.StatusCode = Net.HttpStatusCode.OK Then
                    Login = JsonConvert.DeserializeObject(Of GetirLoginResult)(s)
                    ' Login can keep an object with an empty token here, but IsError then makes
                    ' GetirMenu stop before using it.
                    If IsNothing(Login) OrElse Login.token.IsEmpty() Then
                        IsError = "App.config ten getir bilgilerini kotrol ediniz"
                        LogFile.GetInstance.Log(IsError, "GetirLogin")
                    End If
                Else
                    ' IsError stays empty on this path, so callers detect the failure through
                    ' Login being Nothing.
                    LogFile.GetInstance.Log("Getir Login : " & If(s.NotEmpty(), s, ""), "")
                End If
            End Using
        Catch ex As Exception
            IsError = ex.Message
            Login = Nothing
            LogFile.GetInstance.Log(ex.Message, "Getir Login : " & If(s.NotEmpty(), s, ""))
        Finally
            InitLock.Release()
        End Try
    End Function
End Class
