' Stand-in for the Burdanbi store API, for tests and the example only: a small stateful
' replacement, served by HttpsProxy, that starts from stubs/data/burdanbi.json.
Imports System.IO
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Class Burdanbi
    Implements IReplacement

    Private ReadOnly _user As JObject
    Private ReadOnly _host As String
    Private ReadOnly _orders As JArray
    Private ReadOnly _products As New Dictionary(Of String, JObject)
    ' token -> store id
    Private ReadOnly _tokens As New Dictionary(Of String, Integer)
    Private _busyLevel As Integer

    ' The endpoints that move an order, with the status each gives.
    Private Shared ReadOnly Moves As New Dictionary(Of String, Integer) From {
        {"/api/pos/kabul", 2}, {"/api/pos/basla", 3}, {"/api/pos/teslimatbasla", 4},
        {"/api/pos/teslimedildi", 5}, {"/api/siparis/reddet", 6}, {"/api/pos/teslimatsorun", 8}}

    Public Sub New(dataFile As String)
        Dim data = JObject.Parse(File.ReadAllText(dataFile))
        _user = data("user")
        _host = data.Value(Of String)("host")
        _orders = data("orders")
        For Each p As JObject In data("products")
            _products(p.Value(Of String)("Barkod")) = p
        Next
    End Sub

    Public Function Serves(host As String) As Boolean Implements IReplacement.Serves
        Return host.Split(":"c)(0) = _host
    End Function

    Private Shared Function Refuse(status As Integer, message As String) As StubResponse
        Return New StubResponse(status, JsonConvert.SerializeObject(New With {message}), message)
    End Function

    Public Function Handle(request As StubRequest) As StubResponse Implements IReplacement.Handle
        If request.Path = "/api/pos/giris" AndAlso request.Method = "POST" Then Return SignIn(request)

        Dim store As Integer
        If Not _tokens.TryGetValue(If(request.Header("Cookie"), ""), store) Then Return Refuse(401, "Oturum gecersiz")

        Select Case request.Path
            Case "/api/pos/bekleyen"
                Dim open = _orders.Where(Function(o) o.Value(Of Integer)("storeId") = store AndAlso Not {5, 6, 8}.Contains(o.Value(Of Integer)("status")))
                Return New StubResponse(200, New JArray(open.Select(AddressOf WithoutRows)).ToString())
            Case "/api/siparis/urunler"
                Dim filter = JObject.Parse(request.Query.Substring(request.Query.IndexOf("="c) + 1))
                Dim order = FindOrder(filter.Value(Of Long)("siparisId"), store)
                If order Is Nothing Then Return Refuse(404, "Siparis bulunamadi")
                Return New StubResponse(200, order("rows").ToString())
            Case "/api/pos/yogunluk"
                Dim level = JObject.Parse(request.Body).Value(Of Integer)("status")
                If level < 0 Then Return Refuse(400, "Gecersiz yogunluk " & level)
                _busyLevel = level
                Return New StubResponse(200, "{}", "yogunluk=" & level)
            Case "/api/satis/urunkart"
                Return ProductCards(JArray.Parse(request.Body))
            Case "/api/satis/rafmiktar"
                Return ShelfStock(JArray.Parse(request.Body))
        End Select

        If Moves.ContainsKey(request.Path) Then Return Move(request, store)
        Return Refuse(404, "Bilinmeyen adres " & request.Path)
    End Function

    Private Function SignIn(request As StubRequest) As StubResponse
        Dim info = JObject.Parse(request.Body)
        If info.Value(Of String)("e") <> _user.Value(Of String)("e") OrElse info.Value(Of String)("p") <> _user.Value(Of String)("p") OrElse
           info.Value(Of Integer)("s") <> _user.Value(Of Integer)("s") Then
            Return Refuse(401, "Kullanici bilgileri hatali")
        End If
        Dim token = "oturum=" & Guid.NewGuid().ToString("N")
        _tokens(token) = info.Value(Of Integer)("s")
        Dim result = New JObject From {
            {"api", request.Host}, {"type", 1}, {"changedAt", DateTimeOffset.Now}, {"company", _user("c")},
            {"store", _user("s").ToString()}, {"qr", ""}, {"until", DateTimeOffset.Now.AddHours(1)}, {"token", token}}
        Return New StubResponse(200, result.ToString(), "giris magaza=" & info("s").ToString())
    End Function

    Private Function FindOrder(id As Long, store As Integer) As JObject
        Return _orders.OfType(Of JObject).FirstOrDefault(Function(o) o.Value(Of Long)("orderId") = id AndAlso o.Value(Of Integer)("storeId") = store)
    End Function

    Private Shared Function WithoutRows(order As JToken) As JToken
        Dim copy = CType(order.DeepClone(), JObject)
        copy.Remove("rows")
        Return copy
    End Function

    ' Moves the order in the body to the status of the endpoint; the body's storeId must be the
    ' signed-in store's, and the order that store's.
    Private Function Move(request As StubRequest, store As Integer) As StubResponse
        Dim body = JObject.Parse(request.Body)
        Dim id = body.Value(Of Long)("id")
        Dim order = If(body.Value(Of Integer)("storeId") = store, FindOrder(id, store), Nothing)
        If order Is Nothing Then Return Refuse(404, "Siparis bulunamadi " & id)
        Dim status = Moves(request.Path)
        order("status") = status
        Dim change = "siparis " & id & " durum=" & status
        For Each kept In {"carrierId", "carrierName", "notes", "problem"}
            If body(kept) IsNot Nothing AndAlso body(kept).Type <> JTokenType.Null Then
                order(kept) = body(kept)
                change &= " " & kept & "=" & body(kept).ToString()
            End If
        Next
        Return New StubResponse(200, "{}", change)
    End Function

    Private Function ProductCards(cards As JArray) As StubResponse
        If cards.Any(Function(c) String.IsNullOrWhiteSpace(c.Value(Of String)("Barkod"))) Then
            Return Refuse(400, "Barkod bos urun karti")
        End If
        Dim changes As New List(Of String)
        For Each card As JObject In cards
            Dim barkod = card.Value(Of String)("Barkod")
            If card.Value(Of Boolean)("Silindi") Then
                _products.Remove(barkod)
                changes.Add("silindi " & barkod)
            Else
                _products(barkod) = card
                changes.Add("kart " & barkod)
            End If
        Next
        Return New StubResponse(200, "{}", String.Join(", ", changes))
    End Function

    Private Function ShelfStock(stock As JArray) As StubResponse
        Dim unknown = stock.FirstOrDefault(Function(s) Not _products.ContainsKey(If(s.Value(Of String)("Barkod"), "")))
        If unknown IsNot Nothing Then Return Refuse(400, "Bilinmeyen barkod " & unknown.Value(Of String)("Barkod"))
        For Each s In stock
            _products(s.Value(Of String)("Barkod"))("RafMiktar") = s("Miktar")
        Next
        Return New StubResponse(200, "{}", String.Join(", ", stock.Select(Function(s) s.Value(Of String)("Barkod") & "=" & s("Miktar").ToString())))
    End Function

End Class
