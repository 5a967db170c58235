' Fetches the list of unapproved food orders from the remote API and stores them in Siparisler. It
' first awaits the shared GetirLogin initialisation and stops with False if that reports an error,
' has no login object, or has an empty token. Otherwise it POSTs to the unapproved-orders path
' under GetirPath.GetGetirPath and deserialises a JSON list from a 200 response. Failures are
' written through LogFile.
Imports System.Threading.Tasks
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

Public Class OrdersGetir

    ''' <summary>
    ''' Filled only by a 200 response. Otherwise it keeps its previous value, which is Nothing
    ''' before the first success.
    ''' </summary>
    Public Siparisler As List(Of GetirOrderInfo)

    Public Async Function GetOrders() As Task(Of Boolean)

        Dim data As String

        Try

            ' Init must finish before IsError and Login are read below.
            Await GetirLogin.GetInstance.Init()

            If Not GetirLogin.GetInstance.IsError.IsEmpty Then

                LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError)
                Return False

            Else

                If IsNothing(GetirLogin.GetInstance.Login) Then

                    LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login")
                    Return False

                Else

                    If GetirLogin.GetInstance.Login.token.NotEmpty Then

                        ' The POST sends an empty UTF-8 body, and the login token goes in a header
                        ' named token.
                        Dim content = New StringContent("", Encoding.UTF8)

                        Using httpClient = New HttpClient()
                            httpClient.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            httpClient.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)

                            Dim response As HttpResponseMessage = Await httpClient.PostAsync(GetirPath.GetGetirPath & "/food-orders/periodic/unapproved", content)

                            data = Await response.Content.ReadAsStringAsync()

                            If response.StatusCode = HttpStatusCode.OK Then

                                Siparisler = JsonConvert.DeserializeObject(Of List(Of GetirOrderInfo))(data)

                            Else
                                ' A non-200 status is logged together with the response body, yet
                                ' the method still falls through to return True.
                                LogFile.GetInstance.Log("Getir Login : " & If(IsNothing(data), "", data))
                            End If

                        End Using

                    Else
                        LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token")
                        Return False
                    End If

                End If

            End If

        Catch ex As Exception
            ' data is still Nothing when the failure happened before the response was read, which
            ' is why it is guarded before being logged.
            LogFile.GetInstance.Log(ex.Message, "OrdersGetir : " & If(IsNothing(data), "", data))

            Return False
        End Try

        Return True

    End Function

End Class
