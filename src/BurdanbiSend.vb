Imports Newtonsoft.Json
Imports System.Net
Imports System.Net.Http

Public Class BurdanbiSend

    ''' <summary>
    ''' Hands the path to Execute, which puts the API host of BiLogin.GetInstance.Login before it
    ''' after awaiting Init, so this can run before the first sign-in.
    ''' </summary>
    Public Shared Async Function SendProduct(body As List(Of BurdanbiUrun)) As Task(Of ResultBurdanbi)

        Dim api As String = "/api/satis/urunkart"
        ' A Nothing or zero-item list returns a failed result carrying this text, and no request
        ' is sent.
        If IsNothing(body) OrElse body.Count = 0 Then
            Return New ResultBurdanbi("Liste bos Send product")
        End If

        ' NullValueHandling.Ignore leaves out Nullable fields such as Kdv or Fiyati that are still
        ' Nothing, rather than sending them as null. Value-type fields like EticaretSite (0) and
        ' Silindi (False) are always written.
        Dim json As String = JsonConvert.SerializeObject(body, Formatting.None,
        New JsonSerializerSettings() With {
            .NullValueHandling = NullValueHandling.Ignore
     })

        Return Await Execute(api, json)

    End Function

    ''' <summary>
    ''' Works like SendProduct but posts shelf quantities to the rafmiktar endpoint; here Ignore can
    ''' only drop Nothing strings such as DisSistemRef.
    ''' </summary>
    Public Shared Async Function SendStock(body As List(Of BurdanbiStokMiktar)) As Task(Of ResultBurdanbi)

        Dim api As String = "/api/satis/rafmiktar"
        If IsNothing(body) OrElse body.Count = 0 Then
            Return New ResultBurdanbi("Liste Bos SendStock")
        End If

        Dim json As String = JsonConvert.SerializeObject(body, Formatting.None,
        New JsonSerializerSettings() With {
            .NullValueHandling = NullValueHandling.Ignore
     })

        Return Await Execute(api, json)

    End Function

    ''' <summary>
    ''' Shared by both send methods. It awaits Init, passes three gates that each return a failed
    ''' result, then posts to the path url on the signed-in API host. Any exception becomes a failed
    ''' result, so callers only need to check Status.
    ''' </summary>
    Private Shared Async Function Execute(url As String, jsonText As String) As Task(Of ResultBurdanbi)
        Dim resultmsg As String
        Try
            ' Init is awaited first, so the IsError, Login and token checks below see the state
            ' after it finishes.
            Await BiLogin.GetInstance.Init()

            ' Any IsError text that is not empty stops the send and becomes the ErrorMessage.
            If Not IsEmpty(BiLogin.GetInstance.IsError) Then
                Return New ResultBurdanbi(BiLogin.GetInstance.IsError)
            End If

            If IsNothing(BiLogin.GetInstance.Login) Then
                Return New ResultBurdanbi("IS Null BiLogin.GetInstance.Login")
            End If

            If Not NotEmpty(BiLogin.GetInstance.Login.token) Then
                Return New ResultBurdanbi("IS Null BiLogin.GetInstance.Login.token")
            End If
            url = "https://" & BiLogin.GetInstance.Login.api & url

            Dim response As HttpResponseMessage
            Dim content As HttpContent
            Dim send As HttpContent

            ' StringContent built with only an encoding carries a text/plain content type, so the
            ' JSON body goes out labelled text/plain.
            send = New StringContent(jsonText, System.Text.Encoding.UTF8)

            Dim handler As New HttpClientHandler
            ' With UseCookies off, the handler does not apply its own cookie container, and the
            ' manual Cookie header below is sent as written.
            handler.UseCookies = False

            Using client As New HttpClient(handler)

                client.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("text/plain"))
                client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                ' The token is the whole Cookie header value.
                client.DefaultRequestHeaders.Add("Cookie", BiLogin.GetInstance.Login.token)

                response = Await client.PostAsync(url, send)

                ' Only 200 counts as success; any other status, including other 2xx codes, falls
                ' through to the failure below.
                If response.StatusCode = HttpStatusCode.OK Then
                    Return New ResultBurdanbi
                End If
                content = response.Content
                resultmsg = Await content.ReadAsStringAsync()
                ' The parts are joined with no separators, so the message reads "BurdanbiSend : "
                ' followed by the URL, the posted JSON and the response body.
                Return New ResultBurdanbi("BurdanbiSend : " & url & jsonText & If(Not IsNothing(resultmsg), resultmsg, ""))
            End Using

        Catch ex As Exception
            ' The exception message omits the posted JSON. It includes a response body only if one
            ' was read before the exception.
            Return New ResultBurdanbi("BurdanbiSend : " & url & If(Not IsNothing(resultmsg), resultmsg, "") & vbNewLine &
                                         " Execption Message : " & ex.Message)
        End Try

    End Function

End Class

''' <summary>
''' The parameterless constructor means success (Status True, empty message). The message
''' constructor is the only way Status becomes False.
''' </summary>
Public Class ResultBurdanbi
    Public Status As Boolean = True
    Public ErrorMessage As String = String.Empty

    Sub New()
    End Sub
    Sub New(errormessage As String)
        Me.Status = False
        Me.ErrorMessage = errormessage
    End Sub

End Class

Public Class LooginInfo
    Public Property e As String
    Public Property s As Integer
    Public Property t As String
    Public Property p As String
    Public Property c As String
    ''' <summary>
    ''' Json.NET keeps this initializer value when the configuration JSON has no "u" key.
    ''' </summary>
    Public Property u As String = "site.burdanbi.com:33103"
End Class

Public Class LoginModel
    Public LoginInfo As LooginInfo
    Public Tanimli As Boolean = True


    Private Shared _instance As LoginModel
    Private Shared ReadOnly [Lock] = New Object()

    ''' <summary>
    ''' If the "burdanbi" appSetting is missing, ToString throws. Malformed JSON also throws, and
    ''' either case leaves LoginInfo Nothing and Tanimli False. A value that fails NotEmpty leaves
    ''' LoginInfo Nothing but Tanimli True.
    ''' </summary>
    Private Sub New()
        Try
            Dim veri As String = System.Configuration.ConfigurationManager.AppSettings("burdanbi").ToString()
            If NotEmpty(veri) Then
                LoginInfo = JsonConvert.DeserializeObject(Of LooginInfo)(veri)
            End If

        Catch ex As Exception
            LoginInfo = Nothing
            Tanimli = False
        End Try

    End Sub

    Public Shared ReadOnly Property GetInstance() As LoginModel
        Get
            ' The lock ensures the constructor runs at most once, even when the first accesses
            ' come from several threads at the same time. A failed read is therefore kept for the
            ' life of the process.
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New LoginModel()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property
End Class

Public Class GetOrder
    Public Property tn As Integer = 15
    Public Property siparisId As Long
    Public Sub New(id As Long)
        siparisId = id
    End Sub
End Class

''' <summary>
''' In this code only api (the host in every URL) and token (the Cookie header) are read.
''' </summary>
Public Class LoginResult
    Public Property api As String
    Public Property type As Integer
    Public Property changedAt As DateTime
    Public Property company As String
    Public Property store As String
    Public Property qr As String
    Public Property until As DateTime
    Public Property token As String

End Class

Public Class OrdersBurdanbi
    Public Siparisler As List(Of BurdanbiOrderInfo)

    ''' <summary>
    ''' Uses the same gates as BurdanbiSend.Execute but logs and returns False instead. The status
    ''' code is not checked, so any body is parsed. A JSON null body sets Siparisler to Nothing and
    ''' still returns True.
    ''' </summary>
    Public Async Function GetOrders() As Task(Of Boolean)
        Dim result As String
        Try
            Await BiLogin.GetInstance.Init()

            If Not IsEmpty(BiLogin.GetInstance.IsError) Then
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError)
                Return False
            End If

            If IsNothing(BiLogin.GetInstance.Login) Then
                LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login")
                Return False
            End If

            If Not NotEmpty(BiLogin.GetInstance.Login.token) Then
                LogFile.GetInstance.Log("IS Null BiLogin.GetInstance.Login.token")
                Return False
            End If


            Dim handler As New HttpClientHandler
            handler.UseCookies = False

            Dim response As HttpResponseMessage


            Using client As New HttpClient(handler)

                client.DefaultRequestHeaders.Accept.Add(New System.Net.Http.Headers.MediaTypeWithQualityHeaderValue("text/plain"))
                client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                client.DefaultRequestHeaders.Add("Cookie", BiLogin.GetInstance.Login.token)

                ' The literal filters={} query is sent with every request.
                Dim api As String = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/bekleyen?filters={}"

                response = Await client.GetAsync(api)
                result = Await response.Content.ReadAsStringAsync()

                ' Siparisler is replaced only when parsing succeeds. On an exception it keeps its
                ' previous value.
                Siparisler = JsonConvert.DeserializeObject(Of List(Of BurdanbiOrderInfo))(result)

            End Using

            Return True

        Catch ex As Exception
            ' Logs whatever body was read before the exception, along with the exception message.
            LogFile.GetInstance.Log("OrdersBurdanbi : " & If(Not IsNothing(result), result, ""), ex.Message)
        End Try
        Return False
    End Function

End Class

''' <summary>
''' Json.NET writes these property names unchanged as the JSON keys of each stock item.
''' </summary>
Public Class BurdanbiStokMiktar
    Public Property Barkod As String
    Public Property EticaretSite As Integer
    Public Property Miktar As Double
    Public Property DisSistemRef As String
End Class

''' <summary>
''' Json.NET serializes public fields as well as properties, so every field here becomes a JSON key
''' under its own name.
''' </summary>
Public Class BurdanbiUrun
    Public Barkod As String
    Public EticaretSite As Integer = 0
    Public Silindi As Boolean
    Public Kdv As [Decimal]?
    Public Adi As String
    Public Birimi As String
    Public BirimCarpan As [Decimal]?
    Public BirimUBL As String
    Public Notlar As String
    Public AciklamaHTML As String
    Public Renk As String
    Public Beden As String
    Public Drop As String
    Public Kapasite As String
    Public Fiyati As [Decimal]?
    Public PiyasaFiyati As [Decimal]?

End Class
