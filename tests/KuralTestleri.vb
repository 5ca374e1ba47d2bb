' The rules and branches that the jobs rest on, each through a sale as the sales program makes it.
Public Class KuralTestleri

    ''' <summary>
    ''' The expected numbers show that recipe type 1 adds its main stock as an entry and type 2
    ''' takes it out; the expected quantities, URETILENMI values and ratio prices of the component
    ''' lines also differ between the two types.
    ''' </summary>
    <Fact>
    Public Sub BilesenMiktariVeHareketYonuReceteTipineGore()
        Using o As New Ortam()
            For Each stok In {90, 91, 92, 93, 94, 95, 96, 97}
                o.Stok(stok)
            Next
            ' Both recipes yield 4 and multiply the main quantity by HK_MIKTAR_FIS 2.
            o.Ekle("RECETE", New With {.ID = 11, .STOK = 90, .AKTIF = 1, .RECETE_TIPI = 1, .MIKTAR = 4, .HK_MIKTAR_FIS = "2"},
                   New With {.ID = 12, .STOK = 94, .AKTIF = 1, .RECETE_TIPI = 2, .MIKTAR = 4, .HK_MIKTAR_FIS = "2"})
            o.Bilesen(11, 91, 2, girdiCikti:=1)
            o.Bilesen(11, 92, 2, girdiCikti:=0, turu:=2)
            o.Bilesen(11, 93, 1, girdiCikti:=2)
            o.Bilesen(12, 95, 2, girdiCikti:=1)
            o.Bilesen(12, 96, 3, girdiCikti:=0, turu:=2)
            o.Bilesen(12, 97, 0.5, girdiCikti:=2)

            ' Ten units of each main stock are sold, and each main line's asserted quantity is 20
            ' (10 times HK_MIKTAR_FIS 2).
            o.Sat(1600, 0, Ortam.Satir(90, 10), Ortam.Satir(94, 10))

            Ortam.Yakin(20, o.Detay(90).Single()("MIKTAR_GIRIS"))
            Ortam.Yakin(20, o.Detay(94).Single()("MIKTAR_CIKIS"))
            ' stok: MIKTAR_FIS, URETILENMI, FIYAT (the ratio price where kind 2 sets one)
            For Each beklenen In {({91, 10, 0, 0}), ({92, 20, 0, 0.5}), ({93, 5, 2, 0}), ({95, 20, 0, 0}), ({96, 10, 1, 3}), ({97, 5, 2, 0})}
                ' Each tuple is read as stock, expected MIKTAR_FIS, URETILENMI and FIYAT; the
                ' stock must have exactly one detail row, or Single throws.
                Dim d = o.Detay(CLng(beklenen(0))).Single()
                Ortam.Yakin(beklenen(1), d("MIKTAR_FIS"))
                Assert.Equal(CLng(beklenen(2)), d("URETILENMI"))
                Ortam.Yakin(beklenen(3), d("FIYAT"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub FiyatOnceligi()
        ' Default price name 7 and the last-purchase cost switch are set so that each component
        ' exercises a different price source.
        Using o As New Ortam(New With {.ID = 1, .STOK_FIYAT_AD_VARSAYILAN = 7, .URETIMDE_SONALIS_FIYATI_MALIYET_OLARAK_KULLANILIR = 1})
            ' The sale runs at location 1, so this row gives that location price name 8.
            o.Ekle("LOKASYON", New With {.ID = 1, .STOK_FIYAT_AD = 8})
            o.Stok(110)
            o.Stok(111, sonAlis:=9)
            o.Stok(112, cinsi:=4)
            o.Stok(113, sonAlis:=5)
            o.Stok(114, cinsi:=4)
            o.Stok(115, sonAlis:=5)
            o.Ekle("STOK_FIYAT", New With {.STOK = 112, .STOK_FIYAT_AD = 8, .FIYAT = 6, .KDV_DAHILMI = 0},
                   New With {.STOK = 112, .STOK_FIYAT_AD = 7, .FIYAT = 99, .KDV_DAHILMI = 0},
                   New With {.STOK = 114, .STOK_FIYAT_AD = 8, .FIYAT = 99, .KDV_DAHILMI = 0})
            ' The entry costs 2, but the expected price for 113 is 5, its last purchase price, so
            ' this entry is not used for pricing.
            o.Giris(100001, 113, 1, 100, 2)
            o.Recete(17, 110, 1, 1)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 17, .STOK = 111, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .MALIYET_ELLE_GIRILDI = 1, .FIYAT = 0})
            o.Bilesen(17, 112, 1)
            o.Bilesen(17, 113, 1)
            o.Bilesen(17, 114, 1, fiyat:=3)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 17, .STOK = 115, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .CARPAN = 2})

            o.Sat(1601, 0, Ortam.Satir(110, 1))

            ' Manual cost without a price stays 0; the location's price name before the default;
            ' the last purchase price, not FIFO, when the setting asks, once per pack of CARPAN; the
            ' recipe price first.
            Ortam.Yakin(0, o.Detay(111).Single()("FIYAT"))
            ' Stock 112 has a name-8 price of 6 and a name-7 price of 99; the expected 6 shows the
            ' location's name winning over the default.
            Ortam.Yakin(6, o.Detay(112).Single()("FIYAT"))
            Ortam.Yakin(5, o.Detay(113).Single()("FIYAT"))
            ' Stock 114 has a name-8 price of 99, but the recipe line's price of 3 is expected.
            Ortam.Yakin(3, o.Detay(114).Single()("FIYAT"))
            ' Last purchase 5 times CARPAN 2 gives 10.
            Ortam.Yakin(10, o.Detay(115).Single()("FIYAT"))
        End Using
    End Sub

    <Fact>
    Public Sub MaliyetBloguSonAlisIleDegerlenirElleGirilenCiktiKorunur()
        ' STOK_MALIYET_TURLERI 2 switches on the cost block that this test checks.
        Using o As New Ortam(New With {.ID = 1, .STOK_MALIYET_TURLERI = 2})
            o.Stok(140, sonAlis:=50)
            o.Stok(141)
            o.Stok(142)
            ' The entry at 10 is ignored: the main line's expected price is the last purchase
            ' price of 50.
            o.Giris(100001, 140, 1, 10, 1)
            o.Recete(18, 140, 2, 1)
            ' The output's cost share of 60 percent gives 50 × 60 / 100 = 30.
            o.Bilesen(18, 141, 1, girdiCikti:=2, oran:=60)
            ' A manually entered output price of 7 is expected to survive, even though its 40
            ' percent share would otherwise give 20.
            o.Ekle("RECETE_DETAY", New With {.RECETE = 18, .STOK = 142, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .RECETE_GIRDI_CIKTI = 2, .MALIYET_ORANI = 40, .MALIYET_ELLE_GIRILDI = 1, .FIYAT = 7})

            o.Sat(1602, 0, Ortam.Satir(140, 2))

            Ortam.Yakin(50, o.Detay(140).Single()("FIYAT"))
            Ortam.Yakin(30, o.Detay(141).Single()("FIYAT"))
            Ortam.Yakin(7, o.Detay(142).Single()("FIYAT"))
        End Using
    End Sub

    ''' <summary>
    ''' Choices 1 to 4 pick ALIS, SATIS, EFEKTIF_ALIS and EFEKTIF_SATIS in turn, and 0 is expected
    ''' to fall back to SATIS (32).
    ''' </summary>
    <Theory>
    <InlineData(1, 30)>
    <InlineData(2, 32)>
    <InlineData(3, 29)>
    <InlineData(4, 33)>
    <InlineData(0, 32)>
    Public Sub DovizKurSecimiKurKolonunuSecer(secim As Integer, kur As Double)
        Using o As New Ortam(New With {.ID = 1, .DOVIZ_AD = 1, .DOVIZ_KUR_SECIMI = secim})
            o.Ekle("DOVIZ_KUR_SON", New With {.DOVIZ_AD = 2, .ALIS = 30, .SATIS = 32, .EFEKTIF_ALIS = 29, .EFEKTIF_SATIS = 33})
            o.Stok(120)
            o.Stok(121)
            o.Ekle("RECETE", New With {.ID = 19, .STOK = 120, .AKTIF = 1, .RECETE_TIPI = 1, .DOVIZ_AD = 2, .MIKTAR = 1})
            ' The component is priced at the expected rate, so the main line's FIYAT of 1 depends
            ' on KUR being exactly that rate.
            o.Bilesen(19, 121, 1, fiyat:=kur)

            o.Sat(1603, 0, Ortam.Satir(120, 1))

            Dim ana = o.Detay(120).Single()
            Ortam.Yakin(kur, ana("KUR"))
            Ortam.Yakin(1, ana("FIYAT"))
        End Using
    End Sub

    <Theory>
    <InlineData(1, 600, 60)>
    <InlineData(1, 601, 0)>
    <InlineData(0, 0, 0)>
    Public Sub TevkifatCariyeVeAltLimiteBagli(tevkifat As Integer, altLimit As Double, beklenen As Double)
        ' The sale is 10 × 60 = 600 before 20 percent VAT (120), and half of that VAT gives 60. A
        ' limit of 600 still withholds, 601 withholds nothing, and a customer without TEVKIFAT
        ' withholds nothing.
        Using o As New Ortam(New With {.ID = 1, .TEVKIF_ALT_LIMIT = altLimit})
            o.Ekle("CARI", New With {.ID = 5, .TEVKIFAT = tevkifat})
            o.Stok(130)
            o.Ekle("STOK", New With {.ID = 131, .STOK_CINSI = 1, .KDV_TOPTAN = 20, .TEVKIF = 50})
            o.Recete(20, 130, 1, 1)
            o.Bilesen(20, 131, 1, fiyat:=60)

            o.Sat(1604, 5, Ortam.Satir(130, 10))

            Ortam.Yakin(beklenen, o.Detay(131).Single()("TOPLAM_TEVKIF"))
        End Using
    End Sub

    <Fact>
    Public Sub LokasyonOncelikleri()
        ' ALT_RECETELER_URETILIR lets stock 104 be produced through its own recipe 16 when recipe
        ' 15 needs it.
        Using o As New Ortam(New With {.ID = 1, .ALT_RECETELER_URETILIR = 1})
            For Each stok In {100, 101, 102, 103, 104}
                o.Stok(stok)
            Next
            o.Recete(13, 100, 1, 1)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 13, .STOK = 101, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .LOKASYON = 5})
            o.Ekle("RECETE", New With {.ID = 14, .STOK = 102, .AKTIF = 1, .RECETE_TIPI = 1, .MIKTAR = 1, .GIRIS_CIKIS_URETIM_LOKASYONUNDAN = 1})
            o.Ekle("RECETE_DETAY", New With {.RECETE = 14, .STOK = 101, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .LOKASYON = 5})
            ' 103 takes 104 at location 3; 104 is produced there from 101 of location 5.
            o.Recete(15, 103, 1, 1)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 15, .STOK = 104, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .LOKASYON = 3})
            o.Recete(16, 104, 1, 1)
            o.Ekle("RECETE_DETAY", New With {.RECETE = 16, .STOK = 101, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .LOKASYON = 5})

            ' The first line takes location 5 from its recipe line. The second line's recipe has
            ' GIRIS_CIKIS_URETIM_LOKASYONUNDAN set, so its 101 goes to the sale line's location 2
            ' instead of 5.
            o.Sat(1605, 0, Ortam.Satir(100, 1), Ortam.Satir(102, 1, lokasyon:=2))
            ' Writing the setting straight to the file between the two sales makes it apply only
            ' to the second sale.
            o.Oku("UPDATE FIRMASABITLERI SET URETIM_LOKASYON_ANA_RECETEDEN = 1")
            o.Sat(1606, 0, Ortam.Satir(103, 1))

            ' The line's own location, then the production location, then the sub-recipe's.
            Dim lokasyonlar = o.Detay(101).Select(Function(d) CLng(d("LOKASYON"))).ToArray()
            ' After the setting, 101 inside sub-recipe 16 takes location 3 from the main recipe's
            ' line instead of its own 5.
            Assert.Equal({5L, 2L, 3L}, lokasyonlar)
            Assert.Equal({3L, 1L}, o.Detay(104).Select(Function(d) CLng(d("LOKASYON"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub AyniBarkodluSatirlarIlkSatirinLokasyonundaBirlesir()
        Using o = IslerTestleri.SatisOrtami()
            ' The two A lines (locations 3 and 4) merge into one line at location 3 with 1 + 2 = 3
            ' units. The B line has location 0 and lands on the sale location 1 in a second FIS.
            o.Sat(1607, 0, Ortam.Satir(80, 1, 3, "A"), Ortam.Satir(80, 2, 4, "A"), Ortam.Satir(80, 4, 0, "B"))

            Dim fisler = o.Oku("SELECT F.LOKASYON, D.MIKTAR_FIS FROM FIS F JOIN FIS_DETAY D ON D.FIS = F.ID AND D.STOK = 80 ORDER BY F.ID")
            Assert.Equal(2, fisler.Count)
            Assert.Equal(3L, fisler(0)("LOKASYON"))
            Ortam.Yakin(3, fisler(0)("MIKTAR_FIS"))
            Assert.Equal(1L, fisler(1)("LOKASYON"))
            Ortam.Yakin(4, fisler(1)("MIKTAR_FIS"))
        End Using
    End Sub

    <Fact>
    Public Sub HataliSatirTekBasinaGeriAlinir()
        Using o = IslerTestleri.SatisOrtami()
            o.Stok(84)
            o.Recete(21, 84, 1, 1)
            ' A KAB beyond Integer makes reading the recipe fail after the header was written.
            o.Ekle("RECETE_DETAY", New With {.RECETE = 21, .STOK = 81, .MIKTAR = 1, .RECETE_MIKTAR_TURU = 1, .KAB = 3000000000L})

            ' Stock 84 is listed first, so its failure must not stop stock 80's line that follows
            ' it.
            Dim log = o.Sat(1608, 0, Ortam.Satir(84, 1), Ortam.Satir(80, 1))

            Assert.Contains("SATIR URETIM HATASI StokId=84", log)
            Dim fis = o.Oku("SELECT * FROM FIS").Single()
            ' The only FIS holds stock 80's row, and stock 84 leaves no detail rows.
            Assert.Equal(fis("ID"), o.Detay(80).Single()("FIS"))
            Assert.Empty(o.Detay(84))
            Assert.Single(o.Oku("SELECT * FROM FIS_RECETE"))
        End Using
    End Sub

    <Fact>
    Public Sub YeterliStoktaAltReceteUretilmez()
        Using o = IslerTestleri.TostOrtami(6)
            o.Sat(1609, 0, Ortam.Satir(40, 3))

            ' Exactly one FIS_RECETE row means only the sale's own recipe ran, with no sub-recipe
            ' production.
            Assert.Single(o.Oku("SELECT * FROM FIS_RECETE"))
            Dim ekmek = o.Detay(41).Single()
            ' Selling 3 units consumes 6 of stock 41 at the asserted price of 2.
            Ortam.Yakin(6, ekmek("MIKTAR_CIKIS"))
            Ortam.Yakin(2, ekmek("FIYAT"))
        End Using
    End Sub

End Class
