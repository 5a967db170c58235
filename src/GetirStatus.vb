' Sends order status changes and restaurant open/close requests to a remote delivery API, and
' reads cancel options and restaurant data back, through one shared instance. The order-level
' methods first read or update the local POS_GECICI row through DataLayer, which decides the
' endpoint or skips the call. They then pass a URL to Execute, which POSTs it with the token from
' GetirLogin. Each HTTP method first awaits GetirLogin.GetInstance.Init() and sends only when
' IsError is empty and both Login and its token are present. Any other outcome is logged through
' LogFile and returns False or Nothing.
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json

''' <summary>
''' The constructor is private, so all callers share the instance from GetInstance, and BaseUrl is
''' computed once when GetInstance is first read.
''' </summary>
Public Class GetirStatus

    Private Shared _instance As GetirStatus
    ''' <summary>
    ''' Guards the lazy creation in GetInstance, so two threads reading it at the same time cannot
    ''' build two instances.
    ''' </summary>
    Private Shared ReadOnly [Lock] As New Object()

    ''' <summary>
    ''' Holds the ids of orders that SetStatusHazilaniyor has queued for a delayed prepare call. The
    ''' list is created on the first read of IslemBekleyenSiparisler.
    ''' </summary>
    Private _islemBekleyenGetirSiparisleri As List(Of String)
    Private BaseUrl As String

    Private Sub New()
        ' BaseUrl ends in a slash, so callers append the order id and an action; for order id A1
        ' the verify call goes to <getir path>/food-orders/A1/verify.
        BaseUrl = GetirPath.GetGetirPath() & "/food-orders/"
    End Sub

    Public Shared ReadOnly Property GetInstance() As GetirStatus
        Get
            ' The lock is taken on every read, not only the first, so the null check and the
            ' assignment always run together.
            SyncLock [Lock]
                If IsNothing(_instance) Then
                    _instance = New GetirStatus()
                End If

                Return _instance
            End SyncLock
        End Get
    End Property

    Public ReadOnly Property IslemBekleyenSiparisler() As List(Of String)
        Get
            ' Lazy creation means callers never get Nothing, even before any order has been
            ' queued.
            If IsNothing(_islemBekleyenGetirSiparisleri) Then
                _islemBekleyenGetirSiparisleri = New List(Of String)
            End If

            Return _islemBekleyenGetirSiparisleri
        End Get

    End Property

    Private Sub SetIleritarihliDegil(ByVal orderId As String)
        ' Getirden iletarihli sipariş geldi İletarihli değil olarak işaretleniyor.

        Dim strSql As String = "UPDATE POS_GECICI SET GETIR_ILERI_TARIHLI=0 WHERE GETIR='" & orderId.Replace("'", "''") & "'"
        ' Doubling single quotes keeps an id inside the SQL literal, so O'1 is written as O''1.
        DataLayer.GetInstance.SaveRow(strSql)
    End Sub

    Private Function GetDeliveryType(ByVal orderId As String) As Integer

        Dim strSql As String = "SELECT TOP 1 GETIR_DELIVERY_TYPE FROM POS_GECICI WHERE GETIR = '" & orderId.Replace("'", "''") & "'"
        ' SetStatusTeslimEdildi compares this value with 2 to choose between /deliver and
        ' /handover.
        Return DataLayer.GetInstance.GetInt(strSql).Value
    End Function

    Private Function IsIleriTarihli(ByVal orderId As String) As Boolean
        ' ISNULL turns a NULL flag into 0, so a row with no value is read as not flagged and
        ' SetStatusHazilaniyor proceeds.
        Dim strSql As String = "SELECT TOP 1 ISNULL(GETIR_ILERI_TARIHLI,0) AS GETIR_ILERI_TARIHLI FROM POS_GECICI WHERE GETIR = '" & orderId.Replace("'", "''") & "'"
        Return DataLayer.GetInstance.GetBoolen(strSql).Value
    End Function

    Public Async Sub SetStatusOnaylandi(ByVal orderId As String, ByVal isScheduled As Boolean)
        If IsEmpty(orderId) Then
            Return
        End If

        ' A scheduled order keeps its local flag, which later makes SetStatusHazilaniyor skip it.
        ' A normal order has its flag cleared before the verify POST, so the flag stays 0 even if
        ' that POST returns False.
        If isScheduled Then
            Await Execute(BaseUrl & orderId & "/verify-scheduled")
        Else
            SetIleritarihliDegil(orderId)
            Await Execute(BaseUrl & orderId & "/verify")
        End If
    End Sub

    Public Async Sub SetStatusHazilaniyor(ByVal orderId As String)
        ' An empty id returns before any database read or HTTP call.
        If IsEmpty(orderId)
            Return
        End If

        ' Orders still flagged in POS_GECICI get no prepare call from this method, so nothing is
        ' queued for them.
        If IsIleriTarihli(orderId) Then
            Return
        End If

        ' The id stays in the list for the whole 61 second wait and the POST. Remove drops only
        ' one occurrence, so two calls for the same id add it twice and each call removes one.
        IslemBekleyenSiparisler.Add(orderId)
        ' The 61 seconds (61000 ms) are awaited, so the caller's thread is not held.
        Await Task.Delay(61000)
        Await Execute(BaseUrl & orderId & "/prepare")
        IslemBekleyenSiparisler.Remove(orderId)
    End Sub

    Public Async Sub SetStatusTeslimEdildi(ByVal orderId As String)
        If IsEmpty(orderId) Then
            Return
        End If

        ' Delivery type 2 posts /deliver; any other value, such as 1, posts /handover.
        If GetDeliveryType(orderId) = 2 Then
            Await Execute(BaseUrl & orderId & "/deliver")
        Else
            Await Execute(BaseUrl & orderId & "/handover")
        End If
    End Sub

    Public Async Function SetStatusIptalEdildi(ByVal orderId As String, ByVal cancelBody As CancelBody) As Task(Of Boolean)
        If IsEmpty(orderId) Then
            Return False
        End If

        ' The result is Execute's True or False, so the caller learns whether the API answered
        ' 200.
        Return Await Execute(BaseUrl & orderId & "/cancel", cancelBody)
    End Function

    Public Async Function SetStatusRedEdildi(ByVal orderId As String, ByVal cancelBody As CancelBody) As Task(Of Boolean)
        If IsEmpty(orderId) Then
            Return False
        End If

        ' This is the same request as SetStatusIptalEdildi: the same /cancel endpoint with the
        ' same serialized body.
        Return Await Execute(BaseUrl & orderId & "/cancel", cancelBody)
    End Function

    Public Async Function SetStatusRestoranClose() As Task(Of Boolean)
        ' The URL is built from GetirPath, not BaseUrl, because restaurant calls are outside
        ' /food-orders/. The request is a PUT through ExecuteOpenClose.
        Return Await ExecuteOpenClose(GetirPath.GetGetirPath() & "/restaurants/status/close")
    End Function


    Public Async Function SetStatusRestoranOpen() As Task(Of Boolean)
        Return Await ExecuteOpenClose(GetirPath.GetGetirPath() & "/restaurants/status/open")
    End Function


    ''' <summary>
    ''' POSTs to url and returns True only when the reply is 200. A login error, a missing login or
    ''' token, a non-200 reply or an exception is logged and returns False.
    ''' </summary>
    Public Async Function Execute(ByVal url As String, Optional cancelBody As CancelBody = Nothing) As Task(Of Boolean)
        Dim stringResult As String
        Try
            ' Init is awaited before every request, so the IsError, Login and token checks below
            ' read the state left by this call.
            Await GetirLogin.GetInstance.Init()

            If IsEmpty(GetirLogin.GetInstance.IsError) Then

                If Not IsNothing(GetirLogin.GetInstance.Login) Then

                    If NotEmpty(GetirLogin.GetInstance.Login.token) Then

                        ' When cancelBody is Nothing the body is an empty string; otherwise it is
                        ' cancelBody serialized by Newtonsoft.Json and encoded as UTF-8.
                        Dim contents As HttpContent = New StringContent(If(Not IsNothing(cancelBody), JsonConvert.SerializeObject(cancelBody), ""), Encoding.UTF8)

                        ' A new HttpClient is created for each call, so the Accept and token
                        ' headers added below apply only to this request.
                        Using http As HttpClient = New HttpClient()
                            Dim response As HttpResponseMessage

                            http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            ' The API reads the login token from a header named token.
                            http.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)


                            response = Await http.PostAsync(url, contents)
                            ' The body is read before the status check, so it is available for the
                            ' log on a failed reply.
                            stringResult = Await response.Content.ReadAsStringAsync()

                            ' Only 200 counts as success; a 201 or 204 reply is logged and returns
                            ' False.
                            If response.StatusCode <> Net.HttpStatusCode.OK Then
                                LogFile.GetInstance.Log("Getir Status : " & If(Not IsNothing(stringResult), stringResult, ""), "")
                                Return False
                            Else
                                Return True
                            End If

                        End Using

                    Else
                        LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token", "")
                        Return False
                    End If

                Else
                    LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login", "")
                    Return False
                End If

            Else
                LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError, "")
                Return False
            End If

            Return True
        Catch ex As Exception
            ' stringResult is set only after the response body is read, so an exception before
            ' that logs an empty context.
            LogFile.GetInstance.Log(ex.Message, "Getir Status : " & If(Not IsNothing(stringResult), stringResult, ""))
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Sends a PUT with an empty body. Returns True only when the PUT gets 200. A non-200 reply, a
    ''' login error, a missing login or token, or an exception is logged and returns False.
    ''' </summary>
    Public Async Function ExecuteOpenClose(ByVal url As String) As Task(Of Boolean)
        Dim stringResult As String
        Try
            Await GetirLogin.GetInstance.Init()

            If IsEmpty(GetirLogin.GetInstance.IsError) Then

                If Not IsNothing(GetirLogin.GetInstance.Login) Then

                    If NotEmpty(GetirLogin.GetInstance.Login.token) Then

                        ' The open and close calls carry no payload, only the token header.
                        Dim contents As HttpContent = New StringContent("", Encoding.UTF8)

                        Using http As HttpClient = New HttpClient()
                            Dim response As HttpResponseMessage

                            http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            http.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)


                            response = Await http.PutAsync(url, contents)

                            ' The body is read only on a non-200 reply, where it goes into the
                            ' log.
                            If response.StatusCode <> Net.HttpStatusCode.OK Then
                                stringResult = Await response.Content.ReadAsStringAsync()
                                LogFile.GetInstance.Log("Getir Status : " & If(Not IsNothing(stringResult), stringResult, ""), "")
                                Return False
                            End If

                        End Using

                    Else
                        LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login.token", "")
                        Return False
                    End If

                Else
                    LogFile.GetInstance.Log("IS Null GetirLogin.GetInstance.Login", "")
                    Return False
                End If

            Else
                LogFile.GetInstance.Log(GetirLogin.GetInstance.IsError, "")
                Return False
            End If

            ' A 200 reply leaves the Using block without returning, and control reaches this line.
            Return True
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "Getir Status : " & If(Not IsNothing(stringResult), stringResult, ""))
            Return False
        End Try

    End Function


    ''' <summary>
    ''' GETs the cancel options for orderId and deserializes them on a 200 reply. On any other
    ''' outcome it logs and returns Nothing, so callers must handle Nothing as well as a list.
    ''' </summary>
    Public Async Function GetOptions(ByVal orderId As String) As Task(Of List(Of CancelOption))
        Dim stringResult As String
        Try
            Await GetirLogin.GetInstance.Init()

            If IsEmpty(GetirLogin.GetInstance.IsError) Then

                If Not IsNothing(GetirLogin.GetInstance.Login) Then

                    If NotEmpty(GetirLogin.GetInstance.Login.token) Then

                        Using http As HttpClient = New HttpClient()
                            Dim response As HttpResponseMessage

                            http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            http.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)


                            ' The URL repeats BaseUrl's /food-orders/ prefix, built directly from
                            ' GetirPath.
                            response = Await http.GetAsync(GetirPath.GetGetirPath() & "/food-orders/" & orderId & "/cancel-options")
                            stringResult = Await response.Content.ReadAsStringAsync()

                            If response.StatusCode = Net.HttpStatusCode.OK Then
                                Return JsonConvert.DeserializeObject(Of List(Of CancelOption))(stringResult)
                            Else
                                ' After logging, a non-200 reply leaves the Using block and ends
                                ' at the Return Nothing below.
                                LogFile.GetInstance.Log("Getir Login : " & If(Not IsNothing(stringResult), stringResult, ""), "")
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


            Return Nothing
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "OrdersGetir : " & If(Not IsNothing(stringResult), stringResult, ""))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' GETs /restaurants and returns the body as a Restorant on 200. On any other outcome it logs
    ''' and returns Nothing.
    ''' </summary>
    Public Async Function GetRestorant() As Task(Of Restorant)
        Dim stringResult As String
        Try
            Await GetirLogin.GetInstance.Init()

            If IsEmpty(GetirLogin.GetInstance.IsError) Then

                If Not IsNothing(GetirLogin.GetInstance.Login) Then

                    If NotEmpty(GetirLogin.GetInstance.Login.token) Then

                        Using http As HttpClient = New HttpClient()
                            Dim response As HttpResponseMessage

                            http.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("application/json"))
                            http.DefaultRequestHeaders.Add("token", GetirLogin.GetInstance.Login.token)


                            response = Await http.GetAsync(GetirPath.GetGetirPath() & "/restaurants")
                            stringResult = Await response.Content.ReadAsStringAsync()

                            If response.StatusCode = Net.HttpStatusCode.OK Then
                                Return JsonConvert.DeserializeObject(Of Restorant)(stringResult)
                            Else
                                ' A non-200 reply is logged, leaves the Using block and ends at
                                ' the Return Nothing below.
                                LogFile.GetInstance.Log("Getir Login : " & If(Not IsNothing(stringResult), stringResult, ""), "")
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


            Return Nothing
        Catch ex As Exception
            LogFile.GetInstance.Log(ex.Message, "GetRestorant : " & If(Not IsNothing(stringResult), stringResult, ""))
            Return Nothing
        End Try
    End Function

End Class
