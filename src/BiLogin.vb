Imports System.Net.Http
Imports System.Net.Http.Headers
Imports Newtonsoft.Json

''' <summary>
''' Keeps one shared Burdanbi sign-in for the process, as GetirLogin does for Getir: Init refreshes
''' it, and the Burdanbi calls read Login (api host and Cookie token) and IsError after awaiting
''' Init.
''' </summary>
Public Class BiLogin
    Private Shared _instance As BiLogin
    Private Shared ReadOnly Lock As New Object()
    Private Shared ReadOnly InitLock As New Threading.SemaphoreSlim(1, 1)
    Public Login As LoginResult
    Public IsError As String
    Private Sub New()
    End Sub

    Public Shared ReadOnly Property GetInstance() As BiLogin
        Get
            SyncLock Lock
                If IsNothing(_instance) Then
                    _instance = New BiLogin()
                End If
                Return _instance
            End SyncLock
        End Get
    End Property

    ''' <summary>
    ''' Exits early when the configuration is undefined or the kept sign-in is valid until a later
    ''' time. Otherwise it posts LoginInfo to /api/pos/giris at LoginInfo.u and replaces Login.
    ''' </summary>
    Public Async Function Init() As Task
        Dim s = String.Empty
        ' One Init at a time, so a second caller waits for the sign-in under way instead of
        ' clearing Login and signing in again.
        Await InitLock.WaitAsync()
        Try
            IsError = String.Empty
            If Not LoginModel.GetInstance.Tanimli Then
                IsError = "App.config te burdanbi bilgileri tanimsiz"
                LogFile.GetInstance.Log(IsError, "BiLogin")
                Login = Nothing
                Exit Function
            End If
            If Not IsNothing(Login) Then
                If Login.until > DateTime.Now Then
                    Exit Function
                End If
                Login = Nothing
            End If
            Dim content = New StringContent(JsonConvert.SerializeObject(LoginModel.GetInstance.LoginInfo), System.Text.Encoding.UTF8)
            Using client = New HttpClient(New HttpClientHandler With {.UseCookies = False})
                client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                Dim response As HttpResponseMessage = Await client.PostAsync("https://" & LoginModel.GetInstance.LoginInfo.u & "/api/pos/giris", content)
                s = Await response.Content.ReadAsStringAsync()
                If response.StatusCode = Net.HttpStatusCode.OK Then
                    Login = JsonConvert.DeserializeObject(Of LoginResult)(s)
                    If IsNothing(Login) OrElse Login.token.IsEmpty() Then
                        IsError = "App.config ten burdanbi bilgilerini kotrol ediniz"
                        LogFile.GetInstance.Log(IsError, "BiLogin")
                    End If
                Else
                    LogFile.GetInstance.Log("Burdanbi Login : " & If(s.NotEmpty(), s, ""), "")
                End If
            End Using
        Catch ex As Exception
            IsError = ex.Message
            Login = Nothing
            LogFile.GetInstance.Log(ex.Message, "Burdanbi Login : " & If(s.NotEmpty(), s, ""))
        Finally
            InitLock.Release()
        End Try
    End Function
End Class
