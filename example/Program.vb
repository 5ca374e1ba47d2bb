' Plays the sales program's part: one sale, one call to UretimIslem.FisSonrasiUretim.
'   dotnet run --project example -- "CONNECTION STRING" SATIS_FIS_ID LOKASYON CARI STOK:MIKTAR[:LOKASYON[:BARKOD]] ...
' Personel 1, PC 1, customer address 0 and project 0 are fixed.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 5 Then
            Console.Error.WriteLine("kullanim: UretimOrnek ""BAGLANTI"" SATIS_FIS_ID LOKASYON CARI STOK:MIKTAR[:LOKASYON[:BARKOD]] ...")
            Return 2
        End If
        Dim satirlar As New List(Of FisDetayBilgi)()
        For Each arg In args.Skip(4)
            Dim p = arg.Split(":"c)
            Dim satir As New FisDetayBilgi()
            satir.StokId = Long.Parse(p(0))
            satir.Miktar = Decimal.Parse(p(1), CultureInfo.InvariantCulture)
            If p.Length > 2 Then satir.Lokasyon = Long.Parse(p(2))
            If p.Length > 3 Then satir.Barkod = p(3)
            satirlar.Add(satir)
        Next
        UretimIslem.FisSonrasiUretim(Long.Parse(args(1)), satirlar, 1, Long.Parse(args(2)), 1, Long.Parse(args(3)), 0, 0, args(0))
        Console.WriteLine("Uretim bitti. Gunluk: " & Path.Combine(AppContext.BaseDirectory, "log", "uretim_hata.log"))
        Return 0
    End Function
End Module
