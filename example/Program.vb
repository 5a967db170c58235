Imports System.Configuration
Imports Utility

' A short example of a point-of-sale program using the library: it lists the orders waiting on
' both platforms. Run it with the stand-ins: bash stubs/with-stubs.sh dotnet run --project example
Module Program

    Sub Main()
        Start.SetConfig(ConfigurationManager.ConnectionStrings("pos").ConnectionString, "ornek")
        Siparisler().GetAwaiter().GetResult()
    End Sub

    Async Function Siparisler() As Task
        Dim getir = New OrdersGetir()
        If Await getir.GetOrders() Then
            Console.WriteLine("Getir onay bekleyen siparisler:")
            For Each o In getir.Siparisler
                Console.WriteLine($"  {o.id}  {o.client.name}  {o.GetAddres()}  {o.totalPrice} TL")
            Next
        End If

        Dim burdanbi = New OrdersBurdanbi()
        If Await burdanbi.GetOrders() Then
            Console.WriteLine("Burdanbi bekleyen siparisler:")
            For Each o In burdanbi.Siparisler
                Console.WriteLine($"  {o.orderId}  {o.customerName}  {o.GetAddres()}")
                If Await o.GetRows() Then
                    For Each r In o.Products
                        Console.WriteLine($"      {r.adi} x {r.miktar}")
                    Next
                End If
            Next
        End If
    End Function

End Module
