' Checks how the Getir and Burdanbi order types build one address line from their parts. Each set
' part is added behind its label, and blank parts are left out, even those holding only a space. A
' Getir order with no delivery address gives an empty string.
Imports Xunit

Public Class AddressTests

    <Fact>
    Public Sub GetirAddressJoinsTheSetParts()
        Dim order = New GetirOrderInfo With {.client = New Client With {.deliveryAddress = New DeliveryAddress With {
            .address = "Cumhuriyet Cd.", .aptNo = "5", .floor = "2", .doorNo = "7", .description = "Eczane yani"}}}
        Assert.Equal("Cumhuriyet Cd. No :5 Kat :2 Daire :7 Tarif :Eczane yani", order.GetAddres())

        ' A floor of only a space counts as unset, so only the street is left.
        order.client.deliveryAddress = New DeliveryAddress With {.address = "Cumhuriyet Cd.", .floor = " "}
        Assert.Equal("Cumhuriyet Cd.", order.GetAddres())

        order.client.deliveryAddress = Nothing
        Assert.Equal(String.Empty, order.GetAddres())
    End Sub

    <Fact>
    Public Sub BurdanbiAddressJoinsTheSetParts()
        Dim order = New BurdanbiOrderInfo With {.address = "Main St", .addressBuildingNumberName = "5",
            .addressFloorNumber = 2, .addressDoorNumber = "7", .addressDescription = "Kose", .region = "Center", .city = "Town"}
        Assert.Equal("Main St No :5 Kat :2 Daire :7 Tarif :Kose Center / Town", order.GetAddres())

        ' With an empty door number and no region, only " / " and the city follow the street.
        order = New BurdanbiOrderInfo With {.address = "Main St", .addressDoorNumber = "", .city = "Town"}
        Assert.Equal("Main St / Town", order.GetAddres())
    End Sub

End Class
