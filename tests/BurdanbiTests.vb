Imports Xunit

Public Class BurdanbiTests

    ''' <summary>
    ''' Builds a fresh OrdersBurdanbi for every call, so the list shows the order's current state.
    ''' It gives Nothing once the order is no longer listed, and the delivered-order check relies on
    ''' that.
    ''' </summary>
    Private Shared Async Function Siparis(id As Long) As Task(Of BurdanbiOrderInfo)
        Dim orders = New OrdersBurdanbi()
        Assert.True(Await orders.GetOrders())
        Return orders.Siparisler.FirstOrDefault(Function(o) o.orderId = id)
    End Function

    <Fact>
    Public Async Function SignInKeepsTokenAndApiHost() As Task
        Await BiLogin.GetInstance.Init()
        Assert.Equal("", BiLogin.GetInstance.IsError)
        Assert.StartsWith("oturum=", BiLogin.GetInstance.Login.token)
        Assert.Equal("site.burdanbi.com:33103", BiLogin.GetInstance.Login.api)
    End Function

    <Fact>
    Public Async Function WaitingOrdersWithAddressAndRows() As Task
        Dim orders = New OrdersBurdanbi()
        Assert.True(Await orders.GetOrders())
        Assert.DoesNotContain(orders.Siparisler, Function(o) o.orderId = 6001)
        Dim order = orders.Siparisler.Single(Function(o) o.orderId = 5001)
        Assert.Equal("Ayse Yilmaz", order.customerName)
        Assert.Equal("Cemal Gursel Cd. 12 No :12 Kat :3 Daire :6 Tarif :Eczane ustu Karsiyaka / Izmir", order.GetAddres())

        Assert.True(Await order.GetRows())
        Assert.Equal({"Lahmacun", "Ayran"}, order.Products.Select(Function(r) r.adi))
        Assert.Equal("Acili", order.Products(0).notlar.Single().adi)
        Assert.Equal("Limon", order.Products(0).birlikteSatilanlar.Single().adi)
    End Function

    <Fact>
    Public Async Function StatusChangesReachTheServer() As Task
        Await BiLogin.GetInstance.Init()
        BurdanbiStatus.GetInstance.SetStatus(5002, BurdanbiStatus.Status.ONAYLANDI)
        Assert.NotNull(Await LogLine("siparis 5002 durum=2"))
        ' The listed status 2 matches the durum=2 the update sent for ONAYLANDI.
        Assert.Equal(2, (Await Siparis(5002)).status)

        BurdanbiStatus.GetInstance.SetStatus(5002, BurdanbiStatus.Status.YOLDA, 77, "Kurye Ahmet")
        ' The courier's id and name travel with the YOLDA update.
        Assert.NotNull(Await LogLine("siparis 5002 durum=4 carrierId=77 carrierName=Kurye Ahmet"))

        BurdanbiStatus.GetInstance.SetStatus(5002, BurdanbiStatus.Status.TESLIM_EDILDI)
        Assert.NotNull(Await LogLine("siparis 5002 durum=5"))
        ' After the delivered status (durum=5), the order drops out of the waiting list.
        Assert.Null(Await Siparis(5002))

        BurdanbiStatus.GetInstance.SetStatus(5003, BurdanbiStatus.Status.REDDEDILDI, redSebebi:="Malzeme kalmadi")
        ' The rejection reason reaches the server as notes.
        Assert.NotNull(Await LogLine("siparis 5003 durum=6 notes=Malzeme kalmadi"))
    End Function

    <Fact>
    Public Async Function AnotherStoresOrderIsRefusedAndLogged() As Task
        Await BiLogin.GetInstance.Init()
        BurdanbiStatus.GetInstance.SetStatus(6001, BurdanbiStatus.Status.ONAYLANDI)
        Assert.NotNull(Await LogLine("/api/pos/kabul 404"))
        Assert.Contains("BurdanbiStatus : https://site.burdanbi.com:33103/api/pos/kabul", LogText())
    End Function

    <Fact>
    Public Async Function BusyLevel() As Task
        Assert.True(Await BurdanbiStatus.GetInstance.ChangeStatus(3))
        ' A negative busy level gives False.
        Assert.False(Await BurdanbiStatus.GetInstance.ChangeStatus(-1))
    End Function

    <Fact>
    Public Async Function ProductCards() As Task
        ' As before the program's first sign-in.
        BiLogin.GetInstance.Login = Nothing
        ' Both cards go out in one request whose log line lists them in list order. The second
        ' product has no Kdv set.
        Dim sonuc = Await BurdanbiSend.SendProduct(New List(Of BurdanbiUrun) From {
            New BurdanbiUrun With {.Barkod = "8690000000042", .Adi = "Kunefe", .Fiyati = 120D, .Kdv = 10D},
            New BurdanbiUrun With {.Barkod = "8690000000011", .Adi = "Ayran 300 ml", .Fiyati = 17.5D}})
        Assert.True(sonuc.Status, sonuc.ErrorMessage)
        Assert.NotNull(Await LogLine("kart 8690000000042, kart 8690000000011"))

        ' An empty list fails with a fixed message.
        sonuc = Await BurdanbiSend.SendProduct(New List(Of BurdanbiUrun))
        Assert.False(sonuc.Status)
        Assert.Equal("Liste bos Send product", sonuc.ErrorMessage)

        ' A product without a barcode fails with a message naming the empty-barcode card.
        sonuc = Await BurdanbiSend.SendProduct(New List(Of BurdanbiUrun) From {New BurdanbiUrun With {.Adi = "Barkodsuz"}})
        Assert.False(sonuc.Status)
        Assert.Contains("Barkod bos urun karti", sonuc.ErrorMessage)
    End Function

    <Fact>
    Public Async Function ShelfStock() As Task
        BiLogin.GetInstance.Login = Nothing
        ' The stock upload succeeds even though the login was cleared just before.
        Dim sonuc = Await BurdanbiSend.SendStock(New List(Of BurdanbiStokMiktar) From {
            New BurdanbiStokMiktar With {.Barkod = "8690000000028", .Miktar = 12}})
        Assert.True(sonuc.Status, sonuc.ErrorMessage)

        sonuc = Await BurdanbiSend.SendStock(New List(Of BurdanbiStokMiktar) From {
            New BurdanbiStokMiktar With {.Barkod = "0000000000000", .Miktar = 1}})
        Assert.False(sonuc.Status)
        ' The error for an unknown barcode names that barcode.
        Assert.Contains("Bilinmeyen barkod 0000000000000", sonuc.ErrorMessage)
    End Function

End Class
