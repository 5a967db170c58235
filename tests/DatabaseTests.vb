Imports Xunit

Public Class DatabaseTests

    <Fact>
    Public Sub SetConfigConnectsToTheDatabase()
        Assert.True(Start.SetConfig(Db, "kasa1"))
    End Sub

    <Fact>
    Public Sub SetConfigThrowsWhenNoServerListens()
        Try
            ' Port 1 on loopback with a 2-second timeout fails fast, and SetConfig must throw
            ' UtilityException rather than return False.
            Dim ex = Assert.Throws(Of UtilityException)(Function() Start.SetConfig("Data Source=127.0.0.1,1;User Id=pos;Password=pos;Encrypt=False;Connect Timeout=2", "kasa1"))
            Assert.StartsWith("Data ile bağlantı sağlanamadı", ex.Message)
        Finally
            Baglan()
        End Try
    End Sub

    <Fact>
    Public Sub RefusedStatementComesBackAsErrorAndIsLogged()
        Baglan()
        Dim sonuc = DataLayer.GetInstance.SaveRow("UPDATE OLMAYAN_TABLO SET A=1")
        Assert.True(sonuc.IsError)
        Assert.Contains("OLMAYAN_TABLO", sonuc.ErrorMessage)
        Assert.Contains("Yer   : DataLayer.SaveRow : UPDATE OLMAYAN_TABLO SET A=1", LogText())
    End Sub

End Class
