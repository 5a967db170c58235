Imports System.Threading.Tasks
Imports System.Net.Http.Headers
Imports System.Net.Http
Imports Newtonsoft.Json

''' <summary>
''' Holds one delivery order as plain properties shaped to match the web service's JSON, plus the
''' product lines fetched for it. GetAddres builds a display string from the address fields alone
''' and makes no network call. GetRows must be awaited before Products is read, because only that
''' call fills the list. GetRows first awaits the shared BiLogin initialisation, then uses its token
''' and api host to request the rows for orderId, and reports the outcome as a Boolean instead of
''' throwing.
''' </summary>
Public Class BurdanbiOrderInfo
    Public Property orderId As Long
    Public Property tenantId As Integer
    Public Property storeId As Integer
    Public Property restaurantName As String
    Public Property paymentType As Integer
    Public Property paymentName As String
    Public Property orderTotal As Decimal
    Public Property missingTotal As Decimal
    Public Property customerName As String
    Public Property customerId As Integer
    Public Property customerPhone As String
    Public Property city As String
    Public Property region As String
    Public Property address As String
    Public Property addressId As Integer
    Public Property addressDescription As String
    Public Property addressBuildingNumberName As String
    Public Property addressFloorNumber As Integer
    Public Property addressDoorNumber As String
    Public Property deliveryTimeRangeBegin As DateTime
    Public Property deliveryTimeRangeEnd As DateTime
    Public Property deliveryType As Integer
    Public Property status As Integer
    Public Property statusName As String
    Public Property updatedAt As DateTime
    Public Property actions As List(Of Integer)
    Public Property orderNote As String
    Public Property tableCode As Long
    Public Property cargoFee As Decimal
    Public Property bagFee As Decimal
    Public Property deliveryFee As Decimal
    Public Property invoiceAddress As String
    Public Property invoiceCity As String
    Public Property invoiceDistrict As String
    Public Property invoiceTitle As String
    Public Property invoiceTaxOffice As String
    Public Property invoiceTaxNr As String
    Public Property customerEMail As String

    ''' <summary>
    ''' Starts as Nothing and is replaced wholesale by each successful GetRows call; a response body
    ''' of null also leaves it Nothing.
    ''' </summary>
    Public Property Products As List(Of OrderRow)

    ''' <summary>
    ''' Appends each part that passes NotEmpty, with its label, in a fixed order after the base
    ''' address. With every field set, "Main St", "5", 2, "7", "Center", "Town" give "Main St No :5
    ''' Kat :2 Daire :7 Center / Town".
    ''' </summary>
    Public Function GetAddres() As String
        Dim Res As String = address
        If NotEmpty(addressBuildingNumberName) Then
            Res &= " No :" & addressBuildingNumberName
        End If
        ' The floor number is an Integer, unlike the other parts, so NotEmpty receives a number
        ' here.
        If NotEmpty(addressFloorNumber) Then
            Res &= " Kat :" & addressFloorNumber
        End If
        If NotEmpty(addressDoorNumber) Then
            Res &= " Daire :" & addressDoorNumber
        End If
        If NotEmpty(addressDescription) Then
            Res &= " Tarif :" & addressDescription
        End If
        If NotEmpty(region) Then
            Res &= " " & region
        End If
        If NotEmpty(city) Then
            Res &= " / " & city
        End If
        Return Res
    End Function
    
    ''' <summary>
    ''' Returns True only after the response body has been read and deserialised into Products;
    ''' every other path logs and returns False.
    ''' </summary>
    Public Async Function GetRows() As Task(Of Boolean)
        Dim json As String = Nothing
        Try
            ' Initialisation is awaited first so that IsError and Login reflect the current
            ' session before they are checked.
            Await BiLogin.GetInstance.Init()
            If IsEmpty(BiLogin.GetInstance.IsError) Then
                If Not IsNothing(BiLogin.GetInstance.Login) Then
                    If NotEmpty(BiLogin.GetInstance.Login.token) Then
                        ' The filter carries only this order's orderId. It is serialised to JSON
                        ' and appended directly to the query string.
                        Dim f = New GetOrder(Me.orderId)

                        Dim Filter = JsonConvert.SerializeObject(f)

                        ' Cookie handling by the handler is switched off, so the session token
                        ' reaches the server only through the Cookie header added below.
                        Dim handler = New HttpClientHandler With {.UseCookies = False}

                        Using client = New HttpClient(handler)
                            client.DefaultRequestHeaders.Accept.Add(New MediaTypeWithQualityHeaderValue("text/plain"))
                            client.DefaultRequestHeaders.Add("User-Agent", "pcpos")
                            client.DefaultRequestHeaders.Add("Cookie", BiLogin.GetInstance.Login.token)
                            Dim response As HttpResponseMessage = Await client.GetAsync("https://" & BiLogin.GetInstance.Login.api & "/api/siparis/urunler?filters=" & Filter)
                            json = Await response.Content.ReadAsStringAsync()
                            ' The body is parsed without first checking the HTTP status, so an
                            ' error body that is not a JSON array throws and lands in the Catch.
                            Me.Products = JsonConvert.DeserializeObject(Of List(Of OrderRow))(json)
                        End Using

                        Return True
                    Else
                        LogFile.GetInstance.Log($"IS Null BiLogin.GetInstance.Login.token", "")
                        Return False
                    End If
                Else
                    LogFile.GetInstance.Log($"IS Null BiLogin.GetInstance.Login", "")
                    Return False
                End If
            Else
                LogFile.GetInstance.Log(BiLogin.GetInstance.IsError, "")
                Return False
            End If
        Catch ex As Exception
            ' The raw body is logged when it was already read, which keeps the server's reply for
            ' parse failures; failures before the read log an empty body.
            LogFile.GetInstance.Log("BurdanbiOrderModel : " & If(IsNothing(json), "", json), ex.Message)
            Return False
        End Try
    End Function



End Class

''' <summary>
''' One product line of the order as returned by the rows request, with nested lists that are filled
''' from the same JSON.
''' </summary>
Public Class OrderRow 

    Public Property id As Integer

    Public Property siparisId As Integer

    Public Property stokkartbirimbarkodId As Integer

    Public Property barkod As String

    Public Property adi As String

    Public Property miktar As Decimal

    Public Property fiyat As Decimal

    Public Property notlarToplam As Decimal

    Public Property tutar As Decimal

    Public Property eksikMiktar As Decimal

    Public Property eksikTutar As Decimal

    Public Property eklemeZamani As DateTime

    Public Property musteriNotu As String

    Public Property birlikteSatilanlar As List(Of RowBirlikteSatilanlar) 

    Public Property notlar As List(Of RowNotlar) 
End Class

''' <summary>
''' One note entry belonging to a product line; the notlar list of OrderRow holds these.
''' </summary>
Public Class RowNotlar

    Public Property id As Integer

    Public Property siparisId As Integer

    Public Property siparisurunId As Integer

    Public Property notId As Integer

    Public Property adi As String

    Public Property miktar As Decimal

    Public Property fiyat As Decimal

    Public Property tutar As Decimal

    Public Property eklemeZamani As DateTime
End Class
