Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading.Tasks
Imports Dapper
Imports Newtonsoft.Json

Public Class BurdanbiStatus

    ''' <summary>
    ''' Created on the first read of GetInstance and reused for every later caller.
    ''' </summary>
    Private Shared _instance As BurdanbiStatus

    Shared ReadOnly [Lock] As New Object

    ''' <summary>
    ''' Private so that GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()

    End Sub

    Public Shared ReadOnly Property GetInstance() As BurdanbiStatus
        Get

            ' Every read takes the lock, so concurrent first calls cannot create two instances.
            SyncLock [Lock]

                If IsNothing(_instance) Then
                    _instance = New BurdanbiStatus()
                End If

            End SyncLock

            Return _instance
        End Get
    End Property

    ''' <summary>
    ''' The numeric values are the codes used across the program; only ONAYLANDI, HAZIRLANIYOR,
    ''' YOLDA, TESLIM_EDILDI, REDDEDILDI and IPTAL_EDILDI select an endpoint in SetStatus, and the
    ''' other members leave url unassigned.
    ''' </summary>
    Public Enum Status
        ONAYLANDI = 2
        HAZIRLANIYOR = 3
        YOLDA = 4
        TESLIM_EDILDI = 5
        REDDEDILDI = 6
        IPTAL_ISTEGI_GONDERILDI = 7
        IPTAL_EDILDI = 8
        VAZGECILDI = 9
    End Enum

    ''' <summary>
    ''' Async Sub, so callers cannot await it or see its outcome; failures surface only through the
    ''' log written by Execute. paketciId and paketciAd are used only for YOLDA, and redSebebi only
    ''' for REDDEDILDI.
    ''' </summary>
    Async Sub SetStatus(ByVal id As Long, ByVal status As Status, Optional ByVal paketciId As Long = 0, Optional ByVal paketciAd As String = "", Optional ByVal redSebebi As String = "")

        Dim url As String
        ' Default body with just id and storeId; the HAZIRLANIYOR and TESLIM_EDILDI branches send
        ' it unchanged.
        Dim body As StatusModel = New StatusModel() With {
                .id = id,
                .storeId = LoginModel.GetInstance().LoginInfo.s
        }

        If status = BurdanbiStatus.Status.ONAYLANDI Then
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/kabul"
            body = New StatusModel() With {
               .id = id,
               .storeId = LoginModel.GetInstance().LoginInfo.s
           }
        ElseIf status = BurdanbiStatus.Status.HAZIRLANIYOR Then
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/basla"
        ElseIf status = BurdanbiStatus.Status.YOLDA Then
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/teslimatbasla"
            ' The initializer reads body.id and body.storeId from the default body before body is
            ' reassigned, carrying them into the subclass that adds the carrier fields.
            body = New StatusModelYolda() With {
                .carrierName = paketciAd,
                .id = body.id,
                .storeId = body.storeId,
                .carrierId = paketciId
            }
        ElseIf status = BurdanbiStatus.Status.TESLIM_EDILDI Then
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/teslimedildi"
        ElseIf status = BurdanbiStatus.Status.REDDEDILDI Then
            ' Rejection goes under /api/siparis instead of /api/pos, with the reason sent in
            ' notes.
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/siparis/reddet"
            body.notes = redSebebi
        ElseIf status = BurdanbiStatus.Status.IPTAL_EDILDI Then
            url = "https://" & BiLogin.GetInstance.Login.api & "/api/pos/teslimatsorun"
            ' StatusModelIptal posts to the delivery problem endpoint and carries its problem
            ' field at its default of 5.
            body = New StatusModelIptal() With {
                .id = body.id,
                .storeId = body.storeId
            }
        End If


        If url.NotEmpty() Then
            Await Execute(url, body)
        End If

    End Sub

    ''' <summary>
    ''' The login is refreshed on every call, then error, login and token are checked in that order,
    ''' with each failed check logged. A 200 response is ignored, any other status logs url, JSON
    ''' and response body run together, and every exception is caught here.
    ''' </summary>
    Private Async Function Execute(ByVal url As String, ByVal body As Object) As Task
        Dim responseString As String = Nothing
        Try

            Await BiLogin.GetInstance.Init()

            If BiLogin.GetInstance.IsError.IsEmpty() Then
                If Not IsNothing(BiLogin.GetInstance.Login) Then
                    If BiLogin.GetInstance.Login.token.NotEmpty() Then

                        ' body is declared as Object, but Newtonsoft serializes its runtime type,
                        ' so subclass fields such as carrierId or problem appear in the JSON.
                        Dim dataToJson As String = JsonConvert.SerializeObject(body)
                        ' With no media type given, StringContent sends text/plain; charset=utf-8.
                        Dim data As HttpContent = New StringContent(dataToJson, Encoding.UTF8)

                        Dim handler As HttpClientHandler = New HttpClientHandler()
                        ' Turning off the handler's cookie container lets the manually added
                        ' Cookie header below reach the request.
                        handler.UseCookies = False
                        Using client As HttpClient = New HttpClient(handler)

                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            client.DefaultRequestHeaders.Add("Cookie", BiLogin.GetInstance.Login.token)

                            Dim response As HttpResponseMessage = Await client.PostAsync(url, data)

                            ' Only exactly 200 counts as success; any other 2xx is logged as a
                            ' failure.
                            If response.StatusCode = HttpStatusCode.OK Then

                            Else

                                responseString = Await response.Content.ReadAsStringAsync()
                                LogFile.GetInstance().Log("BurdanbiStatus : " & url & dataToJson & If(Not IsNothing(responseString), responseString, ""))

                            End If

                        End Using
                    Else
                        LogFile.GetInstance().Log("IS Null BiLogin.GetInstance.Login.token")
                    End If
                Else
                    LogFile.GetInstance().Log("IS Null BiLogin.GetInstance.Login")
                End If
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError)
            End If

        Catch ex As Exception

            ' responseString is non-empty only when the exception came after the error body was
            ' read.
            LogFile.GetInstance().Log("BurdanbiStatus : " & If(Not IsNothing(responseString), responseString, ""), ex.Message)

        End Try

    End Function


    ''' <summary>
    ''' Sends the store's busy level as {"status": stt} and returns True only on a 200 response;
    ''' every other path, including exceptions, returns False, so callers learn nothing beyond the
    ''' boolean.
    ''' </summary>
    Public Async Function ChangeStatus(stt As Integer) As Task(Of Boolean)
        Dim responseString As String = Nothing
        Try

            Await BiLogin.GetInstance.Init()

            If BiLogin.GetInstance.IsError.IsEmpty() Then
                If Not IsNothing(BiLogin.GetInstance.Login) Then
                    If BiLogin.GetInstance.Login.token.NotEmpty() Then

                        Dim data As HttpContent = New StringContent(JsonConvert.SerializeObject(New Statu(stt)), Encoding.UTF8)

                        Dim handler As HttpClientHandler = New HttpClientHandler()
                        handler.UseCookies = False
                        Using client As HttpClient = New HttpClient(handler)

                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            client.DefaultRequestHeaders.Add("Cookie", BiLogin.GetInstance.Login.token)

                            Dim response As HttpResponseMessage = Await client.PostAsync("https://" & BiLogin.GetInstance.Login.api & "/api/pos/yogunluk", data)

                            If response.StatusCode = HttpStatusCode.OK Then
                                Return True
                            Else

                                responseString = Await response.Content.ReadAsStringAsync()
                                Return False

                            End If

                        End Using

                    Else
                        LogFile.GetInstance().Log("IS Null BiLogin.GetInstance.Login.token")
                        Return False
                    End If
                Else
                    LogFile.GetInstance().Log("IS Null BiLogin.GetInstance.Login")
                    Return False
                End If
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError)
                Return False
            End If

        Catch ex As Exception

            LogFile.GetInstance().Log("BurdanbiStatus : " & If(Not IsNothing(responseString), responseString, ""), ex.Message)
            Return False

        End Try
    End Function

End Class


'model
Class StatusModel
    ''' <summary>
    ''' Public fields, not properties; Newtonsoft serializes them with these exact names as JSON
    ''' keys, and an unset notes goes out as null.
    ''' </summary>
    Public storeId As Integer
    Public id As Long
    Public notes As String
End Class
Class StatusModelYolda
    Inherits StatusModel
    Public carrierId As Long
    Public carrierName As String
End Class
Class StatusModelIptal
    Inherits StatusModel
    ''' <summary>
    ''' SetStatus never sets this field, so every delivery problem report sends 5.
    ''' </summary>
    Public problem As Integer = 5
End Class


''' <summary>
''' Wraps the integer so that the posted JSON is an object with a single status key rather than a
''' bare number.
''' </summary>
Class Statu
    Public status As Integer

    Public Sub New(status As Integer)
        Me.status = status
    End Sub
End Class
