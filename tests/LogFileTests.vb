' Checks that LogFile writes a plain message and a chain of nested exceptions into today's log
' file. Log returns False for both. Each inner exception gets its own line with a longer prefix,
' the given place follows "Yer   :", and a row of equals signs separates entries.
Imports Xunit

Public Class LogFileTests

    <Fact>
    Public Sub StringAndNestedExceptionLandInTheDayFile()
        Dim ic = New Exception("en ic hata")
        Dim ex = New Exception("dis hata", New Exception("orta hata", ic))

        Assert.False(LogFile.GetInstance.Log("metin hatasi", "LogFileTests"))
        Assert.False(LogFile.GetInstance.Log(ex, "LogFileTests.ex"))

        Dim metin = LogText()
        Assert.Contains("Message: metin hatasi", metin)
        Assert.Contains("Message: dis hata" & vbCrLf & "InnerException: orta hata" & vbCrLf & "InnerException.InnerException: en ic hata", metin)
        Assert.Contains("Yer   : LogFileTests.ex", metin)
        Assert.Contains("================================================", metin)
    End Sub

End Class
