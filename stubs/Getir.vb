' Stand-in for the Getir food API, for tests and the example only: a small stateful replacement,
' served by HttpsProxy at both gateway hosts, that starts from stubs/data/getir.json.
' Order statuses: 400 not approved, 500 approved, 550 prepared, 700 handed over, 900 delivered,
' 1500 cancelled. Restaurant status: 100 open, 200 closed.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Getir
    Implements IReplacement

    Private ReadOnly _data As JObject
    Private ReadOnly _restaurant As JObject
    Private ReadOnly _tokens As New HashSet(Of String)

    Public Sub New(dataFile As String)
        _data = JObject.Parse(File.ReadAllText(dataFile))
        _restaurant = _data("restaurant")
    End Sub

    Public Function Serves(host As String) As Boolean Implements IReplacement.Serves
        Dim name = host.Split(":"c)(0)
        Return name = "food-external-api-gateway.getirapi.com" OrElse name = "food-external-api-gateway.development.getirapi.com"
    End Function

    Private Shared Function Refuse(status As Integer, message As String) As StubResponse
        Return New StubResponse(status, JsonConvert.SerializeObject(New With {message}), message)
    End Function

    Public Function Handle(request As StubRequest) As StubResponse Implements IReplacement.Handle
        Dim route = request.Method & " " & request.Path
        If route = "POST /auth/login" Then Return SignIn(request)
        If Not _tokens.Contains(If(request.Header("token"), "")) Then Return Refuse(401, "Gecersiz token")

        Select Case route
            Case "GET /restaurants/menu"
                Return New StubResponse(200, _data("menu").ToString())
            Case "POST /food-orders/periodic/unapproved"
                Return New StubResponse(200, New JArray(Orders.Where(Function(o) o.Value(Of Integer)("status") = 400)).ToString())
            Case "GET /restaurants"
                Dim details = CType(_restaurant.DeepClone(), JObject)
                details.Remove("restaurantSecretKey")
                Return New StubResponse(200, details.ToString())
            Case "PUT /restaurants/status/open", "PUT /restaurants/status/close"
                _restaurant("status") = If(request.Path.EndsWith("open"), 100, 200)
                Return New StubResponse(200, "{}", "restoran durum=" & _restaurant("status").ToString())
        End Select

        Dim parts = request.Path.Split("/"c)
        If parts.Length <> 4 OrElse parts(1) <> "food-orders" Then Return Refuse(404, "Bilinmeyen adres " & request.Path)
        Dim order = Orders.FirstOrDefault(Function(o) o.Value(Of String)("id") = parts(2))
        If order Is Nothing Then Return Refuse(404, "Siparis bulunamadi " & parts(2))
        Dim status = order.Value(Of Integer)("status")
        Dim scheduled = order.Value(Of Boolean)("isScheduled")
        Dim delivery = order.Value(Of Integer)("deliveryType")

        Select Case request.Method & " " & parts(3)
            Case "GET cancel-options"
                Return New StubResponse(200, _data("cancelOptions").ToString())
            Case "POST verify"
                If status <> 400 OrElse scheduled Then Return Refuse(400, "Onaylanamaz " & parts(2))
                Return Move(order, 500)
            Case "POST verify-scheduled"
                If status <> 400 OrElse Not scheduled Then Return Refuse(400, "Ileri tarihli onaylanamaz " & parts(2))
                Return Move(order, 500)
            Case "POST prepare"
                If status <> 500 Then Return Refuse(400, "Onaylanmamis siparis " & parts(2))
                Return Move(order, 550)
            Case "POST handover"
                If status <> 550 OrElse delivery = 2 Then Return Refuse(400, "Teslim edilemez " & parts(2))
                Return Move(order, 700)
            Case "POST deliver"
                If status <> 550 OrElse delivery <> 2 Then Return Refuse(400, "Teslim edilemez " & parts(2))
                Return Move(order, 900)
            Case "POST cancel"
                Dim body = JObject.Parse(If(request.Body = "", "{}", request.Body))
                Dim reason = body.Value(Of String)("cancelReasonId")
                If Not _data("cancelOptions").Any(Function(c) c.Value(Of String)("id") = reason) Then Return Refuse(400, "Gecersiz iptal nedeni " & reason)
                If status >= 700 Then Return Refuse(400, "Iptal edilemez " & parts(2))
                order("cancelNote") = body("cancelNote")
                Return Move(order, 1500)
        End Select
        Return Refuse(404, "Bilinmeyen adres " & request.Path)
    End Function

    Private ReadOnly Property Orders As IEnumerable(Of JObject)
        Get
            Return _data("orders").OfType(Of JObject)()
        End Get
    End Property

    Private Function SignIn(request As StubRequest) As StubResponse
        Dim info = JObject.Parse(request.Body)
        If info.Value(Of String)("appSecretKey") <> _data.Value(Of String)("appSecretKey") OrElse
           info.Value(Of String)("restaurantSecretKey") <> _restaurant.Value(Of String)("restaurantSecretKey") Then
            Return Refuse(401, "Gecersiz anahtar")
        End If
        Dim token = Guid.NewGuid().ToString("N")
        _tokens.Add(token)
        Return New StubResponse(200, New JObject From {{"restaurantId", _restaurant("id")}, {"token", token}}.ToString(), "giris")
    End Function

    Private Shared Function Move(order As JObject, status As Integer) As StubResponse
        order("status") = status
        Return New StubResponse(200, "{}", "siparis " & order.Value(Of String)("id") & " durum=" & status)
    End Function

End Class
