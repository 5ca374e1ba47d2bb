' Stand-in for SQL Server, no part of the product: starts the TDS server of TdsSunucu.vb.
'   dotnet run --project stubs/SqlSunucu -- PORT DBFILE
Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("kullanim: SqlSunucu PORT VERITABANI_DOSYASI")
            Environment.Exit(2)
        End If
        Dim sunucu As New TdsSunucu(args(1))
        Dim port = sunucu.Baslat(Integer.Parse(args(0)))
        Console.WriteLine("SqlSunucu 127.0.0.1," & port & " uzerinde dinliyor, veritabani: " & Path.GetFullPath(args(1)))
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
