Imports System.Net.Http
Imports Newtonsoft.Json
Imports System.Net.Http.Headers

Public Class GetirMenu
    ''' <summary>
    ''' Refreshes the login through Init, then sends a GET to restaurants/menu with the token and
    ''' returns the deserialized Root. Every failure path logs and returns Nothing, so callers must
    ''' check for Nothing.
    ''' </summary>
    Public Async Function GetMenu() As Task(Of Root)
        Dim s = String.Empty
        Try
            Await GetirLogin.GetInstance.Init()
            ' IsError is checked before Login and token, so a login that recorded an error stops
            ' here even if Login still holds an object.
            If GetirLogin.GetInstance.IsError.IsEmpty() Then
                If Not IsNothing(GetirLogin.GetInstance.Login) Then
                    If GetirLogin.GetInstance.Login.token.NotEmpty() Then
                        Using client As New HttpClient()
                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            ' The token travels in a custom "token" header rather than in
                            ' Authorization.
                            client.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)
                            ' The absolute URL is built by concatenation, unlike Init, which uses
                            ' BaseAddress with a relative path.
                            Dim response As HttpResponseMessage = Await client.GetAsync(GetirPath.GetGetirPath() & "/restaurants/menu")
                            s = Await response.Content.ReadAsStringAsync()
                            If response.StatusCode = Net.HttpStatusCode.OK Then
                                Return JsonConvert.DeserializeObject(Of Root)(s)
                            Else
                                ' A non-OK status only logs the body and then falls through to the
                                ' final Return Nothing.
                                LogFile.GetInstance.Log("Getir Login : " & If(Not IsNothing(s), s, ""), "")
                            End If
                        End Using
                    Else
                        LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token", "")
                        Return Nothing
                    End If
                Else
                    LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login", "")
                    Return Nothing
                End If
            Else
                LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError, "")
                Return Nothing
            End If
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "GetirMenu : " & If(Not IsNothing(s), s, ""))
            Return Nothing
        End Try
        Return Nothing
    End Function
End Class
