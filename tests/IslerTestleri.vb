' One test for each job of the design: a sale through UretimIslem.FisSonrasiUretim against the
' SQL Server stand-in, and the rows it wrote, with values worked out by hand.
Public Class IslerTestleri

    ''' <summary>
    ''' The sale of 10 writes one slip of type 24, whose document number is built from the sale id
    ''' and its own ID. The expected recipe quantities equal the recipe amounts times 10 / 4 = 2.5:
    ''' flour 2 gives the 5 consumed, FIRE 1 gives the 2.5 waste, and bran 1 gives the 2.5 output.
    ''' </summary>
    <Fact>
    Public Sub UretilenReceteUretimFisiYazar()
        Using o As New Ortam()
            o.Stok(10, kdv:=10)
            o.Stok(20, kdv:=10, sonAlis:=5)
            o.Stok(21, kdv:=10)
            o.Recete(1, 10, 1, 4)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 1, .STOK = 20, .RECETE_MIKTAR_TURU = 1, .RECETE_GIRDI_CIKTI = 1, .MIKTAR = 2, .FIRE = 1, .KAB = 1})
            o.Bilesen(1, 21, 1, girdiCikti:=2, fiyat:=3)

            o.Sat(1500, 0, Ortam.Satir(10, 10))

            Dim fis = o.Oku("SELECT * FROM FIS").Single()
            Assert.Equal(24L, fis("FIS_TURU"))
            Assert.Equal("POS-1500-" & fis("ID"), fis("BELGENO"))
            ' 5 flour at 5 = 25 in, 2.5 bran at 3 = 7.5 out: 17.5 over 10 units.
            Dim ana = o.Detay(10).Single()
            Assert.Equal(1L, ana("URETILENMI"))
            Ortam.Yakin(10, ana("MIKTAR_GIRIS"))
            Ortam.Yakin(1.75, ana("FIYAT"))
            Ortam.Yakin(17.5, ana("TUTAR"))
            ' 10% VAT on the 17.5 amount gives 1.75.
            Ortam.Yakin(1.75, ana("TOPLAM_KDV"))
            Dim un = o.Detay(20).Single()
            Ortam.Yakin(5, un("MIKTAR_CIKIS"))
            Ortam.Yakin(5, un("FIYAT"))
            Ortam.Yakin(2.5, un("FIRE"))
            Assert.Equal(10L, un("KAB"))
            Dim kepek = o.Detay(21).Single()
            Assert.Equal(2L, kepek("URETILENMI"))
            Ortam.Yakin(2.5, kepek("MIKTAR_GIRIS"))
            ' The JSON is compared as exact text, so key order and number formatting in
            ' RECETE_INFO must stay as written.
            Assert.Equal("{""ReceteId"":1,""Miktar"":10,""HedefMiktar"":10,""Lokasyon"":1,""ReceteTipi"":1}", CStr(o.Oku("SELECT RECETE_INFO FROM FIS_RECETE WHERE FIS = @F", fis("ID")).Single()("RECETE_INFO")))
            ' The product card's last purchase price and cost both take the produced unit cost of
            ' 1.75.
            Ortam.Yakin(1.75, o.Kart(10)("SON_ALIS_FIYAT"))
            Ortam.Yakin(1.75, o.Kart(10)("MALIYET"))
        End Using
    End Sub

    <Fact>
    Public Sub MaliyetBloguMaliyetiCiktilaraDagitir()
        Using o As New Ortam()
            o.Stok(30, sonAlis:=100)
            o.Stok(31)
            o.Stok(32)
            o.Recete(2, 30, 2, 1)
            o.Bilesen(2, 31, 0.4, girdiCikti:=2, oran:=60)
            o.Bilesen(2, 32, 0.5, girdiCikti:=2, oran:=40)
            o.Giris(100001, 30, 1, 10, 90)

            o.Sat(1501, 0, Ortam.Satir(30, 10))

            ' 10 carcasses from the FIFO layer at 90 = 900, split 60/40.
            Dim ana = o.Detay(30).Single()
            ' The carcass row is an issue (URETILENMI 0, MIKTAR_CIKIS 10), not a produced row,
            ' because the cost block splits its cost into the outputs.
            Assert.Equal(0L, ana("URETILENMI"))
            Ortam.Yakin(10, ana("MIKTAR_CIKIS"))
            Ortam.Yakin(90, ana("FIYAT"))
            Dim but = o.Detay(31).Single()
            ' The outputs are 0.4 × 10 = 4 and 0.5 × 10 = 5. Their shares of 900 are 540 and 360,
            ' which gives unit prices of 540 / 4 = 135 and 360 / 5 = 72.
            Ortam.Yakin(4, but("MIKTAR_GIRIS"))
            Ortam.Yakin(540, but("TUTAR"))
            Ortam.Yakin(135, but("FIYAT"))
            Ortam.Yakin(72, o.Detay(32).Single()("FIYAT"))
            Ortam.Yakin(135, o.Kart(31)("SON_ALIS_FIYAT"))
            Ortam.Yakin(72, o.Kart(32)("SON_ALIS_FIYAT"))
            ' The source stock's card keeps the layer price of 90.
            Ortam.Yakin(90, o.Kart(30)("SON_ALIS_FIYAT"))
        End Using
    End Sub

    ''' <summary>Toast (40) takes 2 bread (41); bread has its own recipe, 2 flour (42) per 4.</summary>
    Friend Shared Function TostOrtami(ekmekStogu As Double) As Ortam
        ' ALT_RECETELER_URETILIR = 1 is the setting under which a short sub-recipe component is
        ' produced inside the same slip, as EksikAltReceteAyniFisteUretilir checks. ekmekStogu
        ' sets the size of the single bread layer at price 2.
        Dim o As New Ortam(New With {.ID = 1, .ALT_RECETELER_URETILIR = 1})
        o.Stok(40)
        o.Stok(41)
        o.Stok(42, sonAlis:=5)
        o.Recete(3, 41, 1, 4)
        o.Bilesen(3, 42, 2)
        o.Recete(4, 40, 1, 1)
        o.Bilesen(4, 41, 2)
        o.Giris(100001, 41, 1, ekmekStogu, 2)
        Return o
    End Function

    <Fact>
    Public Sub EksikAltReceteAyniFisteUretilir()
        Using o = TostOrtami(1)
            o.Sat(1502, 0, Ortam.Satir(40, 3))

            ' Both the toast and the bread production sit in one slip, with one FIS_RECETE row for
            ' each recipe.
            Assert.Single(o.Oku("SELECT * FROM FIS"))
            Assert.Equal(2, o.Oku("SELECT * FROM FIS_RECETE").Count)
            ' 6 bread needed, 1 on hand: 5 produced from 2.5 flour at 5, so 2.5 each.
            Dim ekmek = o.Detay(41)
            Assert.Equal(1L, ekmek(0)("URETILENMI"))
            Ortam.Yakin(5, ekmek(0)("MIKTAR_GIRIS"))
            Ortam.Yakin(2.5, ekmek(0)("FIYAT"))
            Ortam.Yakin(2.5, o.Detay(42).Single()("MIKTAR_CIKIS"))
            ' All 6 bread issued are priced at the produced 2.5, not at a blend with the layer
            ' price of 2, so TUTAR is 6 × 2.5 = 15.
            Ortam.Yakin(6, ekmek(1)("MIKTAR_CIKIS"))
            Ortam.Yakin(2.5, ekmek(1)("FIYAT"))
            Ortam.Yakin(15, ekmek(1)("TUTAR"))
            ' Toast takes 2 bread at 2.5, which gives 5 a unit.
            Ortam.Yakin(5, o.Detay(40).Single()("FIYAT"))
        End Using
    End Sub

    <Fact>
    Public Sub MasrafKalemleriFinansKaydiOlur()
        Using o As New Ortam(New With {.ID = 1, .STOK_FIYAT_AD_VARSAYILAN = 7})
            o.Stok(50)
            o.Stok(51, kdv:=20, cinsi:=4)
            o.Stok(52, kdv:=20, cinsi:=9)
            o.Ekle("STOK_FIYAT", New With {.STOK = 51, .STOK_FIYAT_AD = 7, .FIYAT = 12, .KDV_DAHILMI = 1})
            o.Recete(5, 50, 1, 1)
            o.Bilesen(5, 51, 1)
            ' Gas appears twice in the recipe, 1 and 0.5 per unit. With 3 sold, that is 4.5 in a
            ' single FINANS_DETAY row, so the test expects only two detail rows.
            o.Bilesen(5, 51, 0.5)
            o.Bilesen(5, 52, 1, fiyat:=2)

            o.Sat(1503, 0, Ortam.Satir(50, 3))

            ' Items of stock kind 4 and 9 move no quantity; they are booked only as finance
            ' records tied to the slip by ID and document number.
            Assert.All(o.Oku("SELECT * FROM FIS_DETAY WHERE STOK IN (51, 52)"), Sub(d)
                                                                                   Ortam.Yakin(0, d("MIKTAR_GIRIS"))
                                                                                   Ortam.Yakin(0, d("MIKTAR_CIKIS"))
                                                                               End Sub)
            Dim fis = o.Oku("SELECT * FROM FIS").Single()
            Dim finans = o.Oku("SELECT * FROM FINANS").Single()
            Assert.Equal(fis("BELGENO"), finans("BELGENO"))
            Assert.Equal(fis("ID"), finans("FIS"))
            ' Gas: 4.5 at 12 with VAT = 54; electricity: 3 at 2 + 20% = 7.2.
            Dim detay = o.Oku("SELECT * FROM FINANS_DETAY ORDER BY KART_BORCLU")
            Assert.Equal(2, detay.Count)
            Assert.All(detay, Sub(d) Assert.Equal(56L, d("FINANS_ISLEM_TURU")))
            Assert.Equal(51L, detay(0)("KART_BORCLU"))
            Ortam.Yakin(54, detay(0)("TUTAR"))
            Ortam.Yakin(7.2, detay(1)("TUTAR"))
            Assert.Equal(fis("ID"), detay(1)("KART_ALACAKLI"))
            ' The product price uses the amounts without VAT: gas 54 / 1.2 = 45 plus electricity 3
            ' × 2 = 6 makes 51, and 51 over 3 units is 17.
            Ortam.Yakin(17, o.Detay(50).Single()("FIYAT"))
        End Using
    End Sub

    <Fact>
    Public Sub BilesenFiyatlari()
        Using o As New Ortam(New With {.ID = 1, .STOK_FIYAT_AD_VARSAYILAN = 7})
            o.Stok(60)
            o.Stok(61)
            o.Stok(63)
            o.Stok(65, kdv:=20, cinsi:=4)
            o.Stok(66, sonAlis:=5)
            o.Stok(67, sonAlis:=3)
            o.Ekle("STOK_FIYAT", New With {.STOK = 65, .STOK_FIYAT_AD = 7, .FIYAT = 24, .KDV_DAHILMI = 1})
            o.Recete(6, 60, 1, 2)
            o.Bilesen(6, 61, 1, fiyat:=4)
            o.Bilesen(6, 63, 3, turu:=2)
            o.Bilesen(6, 65, 1)
            o.Bilesen(6, 66, 5)
            ' CARPAN 2 makes one recipe unit of stock 67 a pack of 2 base units.
            o.Ekle("RECETE_DETAY", New With {.RECETE = 6, .STOK = 67, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .CARPAN = 2})
            ' Layers 6 at 2 and 3 at 4, 1 issued before: 5 at 2 and 3 at 4 remain.
            o.Giris(100001, 66, 1, 6, 2, "2026-01-01 00:00:00.000")
            o.Giris(100002, 66, 1, 3, 4, "2026-02-01 00:00:00.000")
            o.Ekle("FIS_DETAY", New With {.ID = 100003, .STOK = 66, .LOKASYON = 1, .MIKTAR_GIRIS = 0, .MIKTAR_CIKIS = 1, .FIS_TARIHI = "2026-03-01 00:00:00.000"})
            o.Giris(100004, 67, 1, 1, 1)

            o.Sat(1504, 0, Ortam.Satir(60, 4))

            ' A fixed component price of 4 is used as given.
            Ortam.Yakin(4, o.Detay(61).Single()("FIYAT"))
            ' Ratio price: MIKTAR 3 over yield 2, on the main quantity.
            Dim oran = o.Detay(63).Single()
            Ortam.Yakin(4, oran("MIKTAR_FIS"))
            Ortam.Yakin(1.5, oran("FIYAT"))
            ' The list price of 24 includes 20% VAT, and removing it gives 20.
            Ortam.Yakin(20, o.Detay(65).Single()("FIYAT"))
            ' 10 needed: 5 x 2 + 3 x 4 + 2 at the last purchase price 5 = 32.
            Ortam.Yakin(3.2, o.Detay(66).Single()("FIYAT"))
            ' 2 packs of 2 are 4 base units: 1 at 1 from the layer and 3 at 3, so 2.5 a unit, 5 a pack.
            Ortam.Yakin(5, o.Detay(67).Single()("FIYAT"))
        End Using
    End Sub

    <Fact>
    Public Sub DovizVeVergiler()
        Using o As New Ortam(New With {.ID = 1, .DOVIZ_AD = 1, .DOVIZ_KUR_SECIMI = 1, .TEVKIF_ALT_LIMIT = 100})
            o.Ekle("DOVIZ_KUR_SON", New With {.DOVIZ_AD = 2, .ALIS = 30, .SATIS = 32, .EFEKTIF_ALIS = 29, .EFEKTIF_SATIS = 33})
            ' Customer 5 is marked for withholding, and the sale below is made to that customer.
            o.Ekle("CARI", New With {.ID = 5, .TEVKIFAT = 1})
            o.Ekle("STOK", New With {.ID = 70, .STOK_CINSI = 1, .KDV_TOPTAN = 20, .OTV_ORAN = 10, .OTV_TUTAR = 1, .TEVKIF = 50})
            o.Ekle("STOK", New With {.ID = 71, .STOK_CINSI = 1, .KDV_TOPTAN = 20, .TEVKIF = 50, .SON_ALIS_FIYAT = 60})
            o.Ekle("RECETE", New With {.ID = 7, .STOK = 70, .AKTIF = 1, .RECETE_TIPI = 1, .DOVIZ_AD = 2, .MIKTAR = 1})
            o.Bilesen(7, 71, 1)

            o.Sat(1505, 5, Ortam.Satir(70, 10))

            Dim bilesen = o.Detay(71).Single()
            Ortam.Yakin(600, bilesen("TUTAR"))
            Ortam.Yakin(120, bilesen("TOPLAM_KDV"))
            ' Withholding is 50% of the VAT: 50% of 120 is 60 here, and 50% of 134 is 67 on the
            ' product row.
            Ortam.Yakin(60, bilesen("TOPLAM_TEVKIF"))
            ' 600 local over 10 units at the buying rate 30: 2 a unit; OTV 60 + 10, KDV 20% of 670.
            Dim ana = o.Detay(70).Single()
            Ortam.Yakin(30, ana("KUR"))
            Ortam.Yakin(2, ana("FIYAT"))
            Ortam.Yakin(60, ana("YEREL_FIYAT"))
            Ortam.Yakin(70, ana("TOPLAM_OTV"))
            Ortam.Yakin(134, ana("TOPLAM_KDV"))
            Ortam.Yakin(67, ana("TOPLAM_TEVKIF"))
            Dim kart = o.Kart(70)
            ' The card keeps the price in the recipe's currency 2. 670 local over 10 units is 67 a
            ' unit, and 67 / 30 at the buying rate is about 2.233; MALIYET stays 67 in local
            ' money.
            Ortam.Yakin(67 / 30, kart("SON_ALIS_FIYAT"))
            Assert.Equal(2L, kart("SON_ALIS_DOVIZ_AD"))
            Ortam.Yakin(67, kart("MALIYET"))
        End Using
    End Sub

    ''' <summary>Product 80 has a recipe, 82 none, 83 one that a zero quantity skips.</summary>
    Friend Shared Function SatisOrtami() As Ortam
        Dim o As New Ortam()
        o.Stok(80)
        o.Stok(81)
        o.Stok(82)
        o.Stok(83)
        o.Recete(8, 80, 1, 1)
        o.Bilesen(8, 81, 1, fiyat:=1)
        o.Recete(9, 83, 1, 1)
        o.Bilesen(9, 81, 1, fiyat:=1)
        Return o
    End Function

    <Fact>
    Public Sub SatisSatirlariBirlestirilirVeAtlanir()
        Using o = SatisOrtami()
            ' A sale with no lines writes no slip.
            o.Sat(1506, 0)
            Assert.Empty(o.Oku("SELECT * FROM FIS"))

            ' The stock 0 line and the zero-quantity line of 83 are skipped, and the two lines of
            ' 80 (2 and 3) are merged into one row of 5.
            Dim log = o.Sat(1507, 0, Ortam.Satir(80, 2), Ortam.Satir(82, 1), Ortam.Satir(0, 5), Ortam.Satir(83, 0), Ortam.Satir(80, 3))

            Dim fis = o.Oku("SELECT * FROM FIS").Single()
            Ortam.Yakin(5, o.Detay(80).Single()("MIKTAR_FIS"))
            Assert.Empty(o.Detay(83))
            ' The start entry in the log counts all 5 incoming lines, skipped ones included.
            Assert.Contains("FisSonrasiUretim BASLADI - FisId:1507 SatirSayisi:5", log)
            ' The commit entry carries the new slip's ID, not the sale id.
            Assert.Contains("COMMIT OK - FisId:" & fis("ID"), log)
        End Using
    End Sub

End Class
