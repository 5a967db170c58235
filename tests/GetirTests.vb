Imports Xunit

Public Class GetirTests

    ''' <summary>
    ''' Builds a fresh OrdersGetir on every call, so the list reflects the orders' current state.
    ''' </summary>
    Private Shared Async Function Bekleyenler() As Task(Of List(Of GetirOrderInfo))
        Dim orders = New OrdersGetir()
        Assert.True(Await orders.GetOrders())
        Return orders.Siparisler
    End Function

    <Fact>
    Public Async Function SignInTokenIsReused() As Task
        Await GetirLogin.GetInstance.Init()
        Dim login = GetirLogin.GetInstance.Login
        Assert.Equal("r-1", login.restaurantId)
        Assert.False(String.IsNullOrEmpty(login.token))
        Await GetirLogin.GetInstance.Init()
        ' A second Init keeps the same Login object rather than signing in again.
        Assert.Same(login, GetirLogin.GetInstance.Login)
    End Function

    <Fact>
    Public Async Function MenuWithNestedOptions() As Task
        Dim menu = Await New GetirMenu().GetMenu()
        Assert.Equal({"Pideler", "Icecekler"}, menu.productCategories.Select(Function(c) c.name.tr))
        Dim lahmacun = menu.productCategories(0).products.Single()
        Assert.Equal("Lahmacun", lahmacun.name.tr)
        Assert.Equal("Buyuk", lahmacun.optionCategories(0).options(0).optionCategories(0).options(0).name.tr)
    End Function

    <Fact>
    Public Async Function UnapprovedOrdersWithClientAddressAndLocalTime() As Task
        Dim orders = Await Bekleyenler()
        Assert.DoesNotContain(orders, Function(o) o.id = "g-1003")
        Dim order = orders.Single(Function(o) o.id = "g-1006")
        Assert.Equal("Ayse Y.", order.client.name)
        Assert.Equal("Bagdat Cd. 250 No :12 Kat :3 Daire :6 Tarif :Eczane ustu", order.GetAddres())
        ' checkoutDate arrives converted to local time, so the expected value is built in UTC and
        ' converted the same way.
        Assert.Equal(New Date(2026, 12, 18, 9, 30, 0, DateTimeKind.Utc).ToLocalTime(), order.checkoutDate)
        Assert.Equal(195D, order.totalPrice)
    End Function

    <Fact>
    Public Async Function ApproveClearsTheScheduledFlagOrVerifiesScheduled() As Task
        Baglan()
        ' Value is the number of rows changed, so exactly one POS_GECICI row must belong to
        ' g-1001. Setting the flag first lets the approval be seen clearing it.
        Assert.Equal(1, DataLayer.GetInstance.SaveRow("UPDATE POS_GECICI SET GETIR_ILERI_TARIHLI=1 WHERE GETIR='g-1001'").Value)
        GetirStatus.GetInstance.SetStatusOnaylandi("g-1001", False)
        Assert.NotNull(Await LogLine("siparis g-1001 durum=500"))
        Assert.False(DataLayer.GetInstance.GetBoolen("SELECT GETIR_ILERI_TARIHLI FROM POS_GECICI WHERE GETIR='g-1001'").Value)
        Assert.DoesNotContain(Await Bekleyenler(), Function(o) o.id = "g-1001")

        ' With True, the call goes to the verify-scheduled endpoint rather than the plain
        ' approval.
        GetirStatus.GetInstance.SetStatusOnaylandi("g-1002", True)
        Assert.NotNull(Await LogLine("/food-orders/g-1002/verify-scheduled 200"))
    End Function

    <Fact>
    Public Async Function PrepareWaitsWithTheIdListedAndSkipsScheduled() As Task
        Baglan()
        GetirStatus.GetInstance.SetStatusHazilaniyor("g-1002")
        ' g-1002 is not queued, and no prepare request is ever sent for it.
        Assert.DoesNotContain("g-1002", GetirStatus.GetInstance.IslemBekleyenSiparisler)

        Dim basla = Date.Now
        GetirStatus.GetInstance.SetStatusHazilaniyor("g-1003")
        ' The call has to return within five seconds, and the order is queued meanwhile for a
        ' delayed prepare.
        Assert.True(Date.Now < basla.AddSeconds(5), "SetStatusHazilaniyor held the caller's thread")
        Assert.Contains("g-1003", GetirStatus.GetInstance.IslemBekleyenSiparisler)
        Await Task.Delay(55000)
        ' A zero wait makes LogLine read the log only once. After 55 seconds no prepare request
        ' has been sent yet.
        Assert.Null(Await LogLine("/food-orders/g-1003/prepare", 0))

        ' Within the next 20 seconds the order reaches status 550, so the delayed step fires
        ' between 55 and 75 seconds after the call.
        Assert.NotNull(Await LogLine("siparis g-1003 durum=550", 20))
        Assert.Null(Await LogLine("/food-orders/g-1002/prepare", 0))
    End Function

    <Fact>
    Public Async Function DeliveredByDeliveryType() As Task
        Baglan()
        GetirStatus.GetInstance.SetStatusTeslimEdildi("g-1004")
        ' The endpoint depends on the order: deliver for g-1004 and handover for g-1005.
        Assert.NotNull(Await LogLine("/food-orders/g-1004/deliver 200"))
        GetirStatus.GetInstance.SetStatusTeslimEdildi("g-1005")
        Assert.NotNull(Await LogLine("/food-orders/g-1005/handover 200"))
    End Function

    <Fact>
    Public Async Function CancelWithAListedReasonOnly() As Task
        Dim options = Await GetirStatus.GetInstance.GetOptions("g-1007")
        Assert.Equal({"c-1", "c-2"}, options.Select(Function(o) o.id))
        ' A reason id that is not among the order's options is refused with False.
        Assert.False(Await GetirStatus.GetInstance.SetStatusRedEdildi("g-1007", New CancelBody With {.cancelReasonId = "c-9", .cancelNote = "yok"}))
        Assert.True(Await GetirStatus.GetInstance.SetStatusIptalEdildi("g-1007", New CancelBody With {.cancelReasonId = options(0).id, .cancelNote = "Malzeme bitti"}))
        Assert.NotNull(Await LogLine("siparis g-1007 durum=1500"))
    End Function

    <Fact>
    Public Async Function RestaurantCloseAndOpen() As Task
        Assert.True(Await GetirStatus.GetInstance.SetStatusRestoranClose())
        Assert.Equal(200, (Await GetirStatus.GetInstance.GetRestorant()).status)
        Dim token = GetirLogin.GetInstance.Login.token
        ' With an invalid token, opening fails and the restaurant keeps the status 200 it got from
        ' closing. The real token is put back afterwards.
        GetirLogin.GetInstance.Login.token = "suresi-dolmus"
        Assert.False(Await GetirStatus.GetInstance.SetStatusRestoranOpen())
        GetirLogin.GetInstance.Login.token = token
        Assert.Equal(200, (Await GetirStatus.GetInstance.GetRestorant()).status)
        Assert.True(Await GetirStatus.GetInstance.SetStatusRestoranOpen())
        Dim restoran = Await GetirStatus.GetInstance.GetRestorant()
        ' Opening moves the status to 100.
        Assert.Equal(100, restoran.status)
        Assert.Equal("Lezzet Duragi", restoran.name)
    End Function

End Class
