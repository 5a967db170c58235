' Starts the stand-ins for tests and the example: the SQL Server stand-in (TDS over SQLite) and the
' HTTPS proxy serving the Getir and Burdanbi replacements. Run by stubs/with-stubs.sh.
' Arguments: repository root, SQL port, proxy port, folder for ca.pem and requests.log.
Imports System.IO

Module Program

    Sub Main(args As String())
        Dim root = If(args.Length > 0, args(0), ".")
        Dim sqlPort = If(args.Length > 1, CInt(args(1)), 14330)
        Dim proxyPort = If(args.Length > 2, CInt(args(2)), 18443)
        Dim outDir = If(args.Length > 3, args(3), Path.GetTempPath())
        Dim data = Path.Combine(root, "stubs", "data")

        Dim sql = New TdsServer(sqlPort, Path.Combine(root, "src", "Sql", "POS_GECICI.sql"), Path.Combine(data, "pos.sql"))
        Dim logPath = Path.Combine(outDir, "requests.log")
        File.WriteAllText(logPath, "")
        Dim proxy = New HttpsProxy(proxyPort, logPath, New Getir(Path.Combine(data, "getir.json")), New Burdanbi(Path.Combine(data, "burdanbi.json")))
        File.WriteAllText(Path.Combine(outDir, "ca.pem"), proxy.CaPem)
        sql.Start()
        proxy.Start()
        Console.WriteLine("stubs: SQL 127.0.0.1:" & sqlPort & ", HTTPS proxy 127.0.0.1:" & proxyPort)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
