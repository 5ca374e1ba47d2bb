' Turns a finished sale into production documents. FisSonrasiUretim merges the sold lines by
' barcode or stock id and finds each line's active recipe. When the firm setting allows, it also
' gathers sub-recipes whose stock falls short, then passes the list to UretimFisiOlustur. That
' method writes one FIS with main and sub-product rows in a single transaction, reprices them from
' accumulated costs, updates last prices, and records recipe and cost-finance rows before
' committing. One SqlConnection opened per call carries every command, and a failure rolls back
' only that line's document.
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

''' <summary>
''' Every member is Shared and the class keeps no shared fields, so all state lives in the
''' connection, transaction and lists that each call passes along.
''' </summary>
Public Class UretimIslem

    ''' <summary>
    ''' Entry point. Each merged line with a positive stock id, a positive quantity and an active
    ''' recipe becomes its own production document, so one sale can yield several FIS rows, each
    ''' committed or rolled back on its own. The lokasyon argument is only a fallback for lines
    ''' whose own location is 0 or less. Nothing is returned and no exception leaves this method:
    ''' every problem ends up in the log file.
    ''' </summary>
    Public Shared Sub FisSonrasiUretim(satisFisId As Long, satirlar As List(Of FisDetayBilgi), personel As Long, lokasyon As Long, pcId As Long, cari As Long, cariAdres As Long, proje As Long, connectionString As String)

        LogBilgi("FisSonrasiUretim BASLADI - FisId:" & satisFisId & " SatirSayisi:" & If(satirlar IsNot Nothing, satirlar.Count.ToString(), "NULL") & " Lokasyon:" & lokasyon & " PcId:" & pcId)

        ' A null or empty list returns before any connection is opened, so no setting is read and
        ' nothing else is logged.
        If satirlar Is Nothing OrElse satirlar.Count = 0 Then
            LogBilgi("Satirlar bos, cikiliyor")
            Return
        End If

        ' The outer Try covers opening the connection and the merge; failures while producing a
        ' single line are handled by the inner Try further down.
        Try
            Using conn As New SqlConnection(connectionString)
                ' The connection stays open for the whole loop. The setting, recipe and sub-recipe
                ' reads run on it without a transaction, before UretimFisiOlustur begins one.
                conn.Open()

                ' AltRecetelerUretilir ayarini oku
                Dim altRecetelerUretilir As Boolean = AltRecetelerUretilirAyari(conn)
                ' Read once per call and used for every line. It decides whether sub-recipes are
                ' gathered and, later, whether the repricing pass in UretimFisiOlustur runs.
                LogBilgi("AltRecetelerUretilir=" & altRecetelerUretilir.ToString())

                ' Fis detaylarini barkod bazinda birlestir (ayni urun ayri satir olmasin)
                Dim birlestirilmisSatirlar As New List(Of FisDetayBilgi)()
                ' The dictionary finds the merged copy for a key, while the list keeps first-seen
                ' order, which is also the order documents are produced in. Quantities add onto
                ' the copies, so the caller's line objects keep their own Miktar.
                Dim birlestirmeDict As New Dictionary(Of String, FisDetayBilgi)()

                ' Lines merge on barcode, or on "STOK_" plus the stock id when the barcode is
                ' empty. Example: two lines with barcode X and quantities 2 and 3 become one line
                ' of 5 that carries the first line's StokId, Barkod and Lokasyon, so a later
                ' line's different location is dropped.
                For Each s In satirlar
                    ' Birlestirme anahtari: barkod varsa barkod, yoksa StokId
                    Dim anahtar As String = If(String.IsNullOrEmpty(s.Barkod), "STOK_" & s.StokId.ToString(), s.Barkod)

                    If birlestirmeDict.ContainsKey(anahtar) Then
                        ' Ayni urun zaten var, miktarini topla
                        birlestirmeDict(anahtar).Miktar += s.Miktar
                        LogBilgi("Birlestirme: Barkod=" & anahtar & " ToplamMiktar=" & birlestirmeDict(anahtar).Miktar)
                    Else
                        ' A fresh object rather than the input line, holding only StokId, Miktar,
                        ' Lokasyon and Barkod; other fields of the input lines are not carried
                        ' over.
                        Dim yeniSatir As New FisDetayBilgi()
                        yeniSatir.StokId = s.StokId
                        yeniSatir.Miktar = s.Miktar
                        yeniSatir.Lokasyon = s.Lokasyon
                        yeniSatir.Barkod = s.Barkod
                        birlestirmeDict(anahtar) = yeniSatir
                        birlestirilmisSatirlar.Add(yeniSatir)
                    End If
                Next

                LogBilgi("Birlestirme sonrasi satir sayisi: " & birlestirilmisSatirlar.Count & " (onceki: " & satirlar.Count & ")")

                For Each satir In birlestirilmisSatirlar
                    Try
                        LogBilgi("Satir: StokId=" & satir.StokId & " Miktar=" & satir.Miktar & " Lokasyon=" & satir.Lokasyon)

                        ' Checked after merging, so signed quantities net out first: lines of 5
                        ' and -5 for one product sum to 0 and produce nothing, while 5 and -2
                        ' produce 3.
                        If satir.StokId <= 0 OrElse satir.Miktar <= 0 Then
                            LogBilgi("StokId veya Miktar gecersiz, atlaniyor")
                            Continue For
                        End If

                        ' Aktif reçete ID'sini bul
                        Dim receteId As Long = AktifReceteIdBul(satir.StokId, conn)
                        LogBilgi("ReceteId=" & receteId & " (StokId=" & satir.StokId & ")")
                        ' AktifReceteIdBul returns 0 both when no active recipe exists and when
                        ' the query yields NULL, so either case skips the line before anything is
                        ' written.
                        If receteId <= 0 Then
                            LogBilgi("Aktif recete bulunamadi, atlaniyor")
                            Continue For
                        End If

                        ' Ana ürünü al
                        Dim anaUrun As ReceteAnaUrunBilgi = AnaUrunAl(receteId, conn)
                        ' AnaUrunAl returns Nothing when the recipe procedure gives no row; the
                        ' line is then skipped before any document or transaction is started.
                        If anaUrun Is Nothing Then
                            LogBilgi("AnaUrun alinamadi, atlaniyor")
                            Continue For
                        End If
                        LogBilgi("AnaUrun: STOK=" & anaUrun.STOK & " MIKTAR=" & anaUrun.MIKTAR & " RECETE_TIPI=" & anaUrun.RECETE_TIPI)

                        ' Lokasyon belirle: fis satirindaki lokasyon
                        Dim hedefLokasyon As Long = If(satir.Lokasyon > 0, satir.Lokasyon, lokasyon)

                        ' Recete listesini olustur
                        Dim receteler As New List(Of ReceteBilgi)()
                        ' The sold line's own location wins when positive, otherwise the lokasyon
                        ' argument. It becomes the top recipe's location and the production
                        ' header's location. Miktar and HedefMiktar both start at the merged
                        ' quantity, and AltReceteleriTopla scales sub-recipe needs from
                        ' HedefMiktar.
                        Dim ustRecete As New ReceteBilgi()
                        ustRecete.ReceteId = receteId
                        ustRecete.Lokasyon = hedefLokasyon
                        ustRecete.Miktar = satir.Miktar
                        ustRecete.HedefMiktar = satir.Miktar
                        ustRecete.AltRecete = False
                        ustRecete.AnaUrun = anaUrun

                        ' Alt receteleri topla
                        If altRecetelerUretilir Then
                            ' These reads carry no transaction, so they must stay before
                            ' UretimFisiOlustur opens one. ADO.NET rejects a command that lacks
                            ' the pending transaction of its connection.
                            AltReceteleriTopla(ustRecete, receteler, conn)
                        End If
                        ' The top recipe is appended last. The sort below compares b to a, and
                        ' Boolean.CompareTo ranks False before True, so reversing the operands
                        ' moves every AltRecete=True entry ahead of it. Sub-recipe rows are
                        ' therefore written before the top recipe's rows.
                        receteler.Add(ustRecete)

                        ' Receteleri siralayalim (alt receteler once)
                        receteler.Sort(Function(a, b) b.AltRecete.CompareTo(a.AltRecete))

                        ' UretimFisi olustur
                        UretimFisiOlustur(receteler, hedefLokasyon, personel, satisFisId, pcId, cari, cariAdres, proje, conn, altRecetelerUretilir)
                        LogBilgi("UretimFisi olusturuldu - ReceteId:" & receteId & " ReceteSayisi:" & receteler.Count)

                    Catch exSatir As Exception
                        ' UretimFisiOlustur rolls back and rethrows, so catching here per line
                        ' lets the remaining merged lines still get their documents.
                        LogBilgi("SATIR URETIM HATASI StokId=" & satir.StokId & ": " & exSatir.Message)
                        LogYaz(exSatir)
                    End Try
                Next
            End Using
        Catch ex As Exception
            ' Reached only by failures outside the per-line handler, such as opening the
            ' connection; lines not yet processed are then abandoned.
            LogYaz(ex)
        End Try

    End Sub

#Region "Recete Islemleri"

    ''' <summary>
    ''' Picks the lowest ID among the stock's active recipes when several exist, and returns 0 when
    ''' there is none. The caller treats any value of 0 or less as no recipe.
    ''' </summary>
    Private Shared Function AktifReceteIdBul(stokId As Long, conn As SqlConnection) As Long
        Using cmd As New SqlCommand("SELECT TOP 1 ID FROM RECETE WHERE STOK = @STOK AND AKTIF = 1 ORDER BY ID", conn)
            cmd.Parameters.AddWithValue("@STOK", stokId)
            Dim sonuc = cmd.ExecuteScalar()
            If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                Return CLng(sonuc)
            End If
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Reads only the first row of the procedure's result, and ID comes from the argument, not the
    ''' result. Columns read without Try must be present, or the reader's indexer throws out of this
    ''' function. The wrapped ones fall back when the column is missing, while a DBNull value just
    ''' leaves the field unassigned.
    ''' </summary>
    Private Shared Function AnaUrunAl(receteId As Long, conn As SqlConnection) As ReceteAnaUrunBilgi
        Using cmd As New SqlCommand("EXEC URETIM_RECETE_ANA_URUNUNU_VER @ID=" & receteId, conn)
            Using dr As SqlDataReader = cmd.ExecuteReader()
                If dr.Read() Then
                    Dim anaUrun As New ReceteAnaUrunBilgi()
                    anaUrun.ID = receteId
                    If Not IsDBNull(dr("RECETE_TIPI")) Then anaUrun.RECETE_TIPI = CInt(dr("RECETE_TIPI"))
                    If Not IsDBNull(dr("STOK")) Then anaUrun.STOK = CLng(dr("STOK"))
                    If Not IsDBNull(dr("DOVIZ_AD")) Then anaUrun.DOVIZ_AD = CLng(dr("DOVIZ_AD"))
                    If Not IsDBNull(dr("MIKTAR")) Then anaUrun.MIKTAR = CDec(dr("MIKTAR"))
                    If Not IsDBNull(dr("STOK_BIRIM")) Then anaUrun.STOK_BIRIM = CLng(dr("STOK_BIRIM"))
                    Try
                        If Not IsDBNull(dr("CARPAN")) Then anaUrun.CARPAN = CDec(dr("CARPAN"))
                    Catch
                        ' Defaults to 1 only when the column is absent. UretimFisiOlustur
                        ' separately treats any CARPAN of 0 or less as 1.
                        anaUrun.CARPAN = 1D
                    End Try
                    Try
                        If Not IsDBNull(dr("BARKOD")) Then anaUrun.BARKOD = dr("BARKOD").ToString()
                    Catch
                        ' A missing BARKOD column gives an empty string, whereas DBNull leaves the
                        ' field unassigned. This matters later: If(anaUrun.BARKOD,
                        ' anaStokBilgi.BARKOD) falls back to the stock barcode only when the value
                        ' is Nothing, not when it is empty.
                        anaUrun.BARKOD = ""
                    End Try
                    Try
                        If Not IsDBNull(dr("GIRIS_CIKIS_URETIM_LOKASYONUNDAN")) Then
                            anaUrun.GIRIS_CIKIS_URETIM_LOKASYONUNDAN = CBool(dr("GIRIS_CIKIS_URETIM_LOKASYONUNDAN"))
                        End If
                    Catch
                    End Try
                    Try
                        If Not IsDBNull(dr("HK_MIKTAR_FIS")) Then anaUrun.HK_MIKTAR_FIS = dr("HK_MIKTAR_FIS").ToString()
                    Catch
                        ' HK_MIKTAR_FIS is kept as text here and only parsed when
                        ' UretimFisiOlustur scales the main quantity with it.
                        anaUrun.HK_MIKTAR_FIS = ""
                    End Try
                    Try
                        If Not IsDBNull(dr("MALIYETLER_ELLE_GIRILIR")) Then
                            anaUrun.MALIYETLER_ELLE_GIRILIR = CBool(dr("MALIYETLER_ELLE_GIRILIR"))
                        End If
                    Catch
                    End Try
                    Return anaUrun
                End If
            End Using
        End Using
        ' With no row, the caller skips the line, or AltReceteleriTopla drops that sub-recipe
        ' together with everything below it.
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns every sub-product row of the recipe for the given location. Unlike AnaUrunAl, most
    ''' columns are read without Try, so a column missing from the result throws to the caller. The
    ''' optional transaction must be supplied once one is open on the connection, and
    ''' UretimFisiOlustur, the only caller, does so.
    ''' </summary>
    Private Shared Function AltUrunleriAl(receteId As Long, lokasyon As Long, conn As SqlConnection, Optional tran As SqlTransaction = Nothing) As List(Of ReceteAltUrunBilgi)
        Dim liste As New List(Of ReceteAltUrunBilgi)()
        Using cmd As New SqlCommand("EXEC URETIM_RECETE_ALT_URUNUNU_VER @ID=" & receteId & ",@LOKASYON=" & lokasyon, conn)
            ' Without this assignment ADO.NET would reject the command, because the connection
            ' then has an open local transaction.
            If tran IsNot Nothing Then cmd.Transaction = tran
            Using dr As SqlDataReader = cmd.ExecuteReader()
                While dr.Read()
                    Dim altUrun As New ReceteAltUrunBilgi()
                    If Not IsDBNull(dr("RECETE_MIKTAR_TURU")) Then altUrun.RECETE_MIKTAR_TURU = CInt(dr("RECETE_MIKTAR_TURU"))
                    If Not IsDBNull(dr("LOKASYON")) Then altUrun.LOKASYON = CLng(dr("LOKASYON"))
                    If Not IsDBNull(dr("RECETE_GIRDI_CIKTI")) Then altUrun.RECETE_GIRDI_CIKTI = CInt(dr("RECETE_GIRDI_CIKTI"))
                    If Not IsDBNull(dr("STOK")) Then altUrun.STOK = CLng(dr("STOK"))
                    If Not IsDBNull(dr("MIKTAR")) Then altUrun.MIKTAR = CDec(dr("MIKTAR"))
                    If Not IsDBNull(dr("FIRE")) Then altUrun.FIRE = CDec(dr("FIRE"))
                    If Not IsDBNull(dr("STOK_BIRIM")) Then altUrun.STOK_BIRIM = CLng(dr("STOK_BIRIM"))
                    If Not IsDBNull(dr("BARKOD")) Then altUrun.BARKOD = dr("BARKOD").ToString()
                    If Not IsDBNull(dr("CARPAN")) Then altUrun.CARPAN = CDec(dr("CARPAN"))
                    If Not IsDBNull(dr("MALIYET_ORANI")) Then altUrun.MALIYET_ORANI = CDec(dr("MALIYET_ORANI"))
                    If Not IsDBNull(dr("KAB")) Then altUrun.KAB = CInt(dr("KAB"))
                    If Not IsDBNull(dr("FIYAT")) Then altUrun.FIYAT = CDec(dr("FIYAT"))
                    Try
                        If Not IsDBNull(dr("HK_MIKTAR_FIS")) Then altUrun.HK_MIKTAR_FIS = dr("HK_MIKTAR_FIS").ToString()
                    Catch
                        altUrun.HK_MIKTAR_FIS = ""
                    End Try
                    Try
                        If Not IsDBNull(dr("MALIYET_ELLE_GIRILDI")) Then
                            altUrun.MALIYET_ELLE_GIRILDI = CBool(dr("MALIYET_ELLE_GIRILDI"))
                        End If
                    Catch
                    End Try
                    ' A sub-product without its own location takes the location the recipe was
                    ' requested for, so the location rules in UretimFisiOlustur start from that
                    ' value instead of 0.
                    If altUrun.LOKASYON = 0 Then altUrun.LOKASYON = lokasyon
                    liste.Add(altUrun)
                End While
            End Using
        End Using
        Return liste
    End Function

    ''' <summary>
    ''' Collects stock details from STOK_ARA and FIYAT_ALIS_FIYATI_KART. Each procedure and each
    ''' column has its own Try, so a failing call or missing column is logged or ignored and the
    ''' partly filled object is still returned; it never returns Nothing. The four text fields start
    ''' as empty strings and stay so when a column is missing or DBNull.
    ''' </summary>
    Private Shared Function StokBilgiAl(stokId As Long, conn As SqlConnection, tran As SqlTransaction) As StokBilgi
        Dim bilgi As New StokBilgi()
        bilgi.KOD = ""
        bilgi.IC_BARKOD = ""
        bilgi.BARKOD = ""
        bilgi.KOLI_BARKODU = ""
        ' STOK_ARA ile genel bilgiler
        Try
            ' Passing tran keeps this read inside the document's transaction; StokBilgiAl is only
            ' called from UretimFisiOlustur while that transaction is open.
            Using cmd As New SqlCommand("EXEC STOK_ARA @STOK=" & stokId, conn, tran)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        Try
                            If Not IsDBNull(dr("STOK_CINSI")) Then bilgi.STOK_CINSI = CLng(dr("STOK_CINSI"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("KDV_TOPTAN")) Then bilgi.KDV_TOPTAN = CDec(dr("KDV_TOPTAN"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("KOD")) Then bilgi.KOD = dr("KOD").ToString()
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("IC_BARKOD")) Then bilgi.IC_BARKOD = dr("IC_BARKOD").ToString()
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("BARKOD")) Then bilgi.BARKOD = dr("BARKOD").ToString()
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("OTV_ORAN")) Then bilgi.OTV_ORAN = CDec(dr("OTV_ORAN"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("OTV_TUTAR")) Then bilgi.OTV_TUTAR = CDec(dr("OTV_TUTAR"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("TEVKIF")) Then bilgi.TEVKIF = CDec(dr("TEVKIF"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("SERINO_ZORUNLU")) Then bilgi.SERINO_ZORUNLU = CBool(dr("SERINO_ZORUNLU"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("PARTINO_ZORUNLU")) Then bilgi.PARTINO_ZORUNLU = CBool(dr("PARTINO_ZORUNLU"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("CARPAN")) Then bilgi.CARPAN_SP = CDec(dr("CARPAN"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("STOK_BIRIM")) Then bilgi.STOK_BIRIM_SP = CLng(dr("STOK_BIRIM"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("DOVIZ_AD")) Then bilgi.DOVIZ_AD = CLng(dr("DOVIZ_AD"))
                        Catch
                        End Try
                        ' Ic/Koli barkod ayikla
                        If bilgi.IC_BARKOD <> "" Then
                            ' When an inner barcode is present, the stock's BARKOD moves to
                            ' KOLI_BARKODU and the inner barcode becomes BARKOD. Example: BARKOD
                            ' B1 and IC_BARKOD I1 end as BARKOD I1 and KOLI_BARKODU B1. Without
                            ' IC_BARKOD, KOLI_BARKODU stays empty.
                            bilgi.KOLI_BARKODU = bilgi.BARKOD
                            bilgi.BARKOD = bilgi.IC_BARKOD
                        End If
                        LogBilgi("StokBilgiAl STOK_ARA OK: StokId=" & stokId & " STOK_CINSI=" & bilgi.STOK_CINSI & " KDV=" & bilgi.KDV_TOPTAN & " KOD=" & bilgi.KOD)
                    Else
                        ' No row leaves the fields as they are, and the purchase price procedure
                        ' below is still called.
                        LogBilgi("StokBilgiAl: STOK_ARA BULUNAMADI StokId=" & stokId)
                    End If
                End Using
            End Using
        Catch exStok As Exception
            LogBilgi("StokBilgiAl STOK_ARA HATA: StokId=" & stokId & " | " & exStok.Message)
        End Try
        ' Son alis fiyati ve doviz
        Try
            ' Runs even when STOK_ARA failed or found nothing, so the last purchase price and its
            ' currency can still be filled.
            Using cmd As New SqlCommand("EXEC FIYAT_ALIS_FIYATI_KART @STOK=" & stokId, conn, tran)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        Try
                            If Not IsDBNull(dr("SON_ALIS_FIYAT")) Then bilgi.SON_ALIS_FIYATI = CDec(dr("SON_ALIS_FIYAT"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("DOVIZ_AD")) Then bilgi.SON_ALIS_DOVIZ_AD = CLng(dr("DOVIZ_AD"))
                        Catch
                        End Try
                    End If
                End Using
            End Using
        Catch exFiyat As Exception
            LogBilgi("StokBilgiAl FIYAT_ALIS_FIYATI_KART HATA: StokId=" & stokId & " | " & exFiyat.Message)
        End Try
        ' Any STOK_CINSI still 0 after both reads becomes 1, so rows are never written with kind
        ' 0. Only kinds 4 and 9 get special handling further on.
        If bilgi.STOK_CINSI = 0 Then bilgi.STOK_CINSI = 1
        Return bilgi
    End Function

    ''' <summary>
    ''' Any failure, a missing settings row or a NULL column yields False. That turns off both
    ''' sub-recipe gathering and the repricing pass.
    ''' </summary>
    Private Shared Function AltRecetelerUretilirAyari(conn As SqlConnection) As Boolean
        Try
            Using cmd As New SqlCommand("SELECT TOP 1 ISNULL(ALT_RECETELER_URETILIR,0) FROM FIRMASABITLERI", conn)
                Dim sonuc = cmd.ExecuteScalar()
                If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                    Return CBool(sonuc)
                End If
            End Using
        Catch
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Reads the firm settings inside the transaction. The ISNULL defaults in the query match the
    ''' initial values of UretimAyarlar field for field, so a missing row, a NULL column and a
    ''' failing read all leave the same values. A failing read is only logged and the object is
    ''' still returned.
    ''' </summary>
    Private Shared Function AyarlarOku(conn As SqlConnection, tran As SqlTransaction) As UretimAyarlar
        Dim ayarlar As New UretimAyarlar()
        Try
            Using cmd As New SqlCommand("SELECT TOP 1 ISNULL(STOK_MALIYET_TURLERI,0) AS STOK_MALIYET_TURLERI, ISNULL(URETIMDE_SONALIS_FIYATI_MALIYET_OLARAK_KULLANILIR,0) AS URETIMDE_SONALIS_FIYATI_MALIYET_OLARAK_KULLANILIR, ISNULL(URETIM_LOKASYON_ANA_RECETEDEN,0) AS URETIM_LOKASYON_ANA_RECETEDEN, ISNULL(DOVIZ_AD,1) AS DOVIZ_AD, ISNULL(DOVIZ_KUR_SECIMI,2) AS DOVIZ_KUR_SECIMI, ISNULL(STOK_FIYAT_AD_VARSAYILAN,0) AS STOK_FIYAT_AD_VARSAYILAN, ISNULL(TEVKIF_ALT_LIMIT,0) AS TEVKIF_ALT_LIMIT FROM FIRMASABITLERI", conn, tran)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        Try
                            If Not IsDBNull(dr("STOK_MALIYET_TURLERI")) Then ayarlar.StokMaliyetTurleri = CLng(dr("STOK_MALIYET_TURLERI"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("URETIMDE_SONALIS_FIYATI_MALIYET_OLARAK_KULLANILIR")) Then ayarlar.UretimdeSonAlisFiyatiniMaliyetOlarakKullan = CBool(dr("URETIMDE_SONALIS_FIYATI_MALIYET_OLARAK_KULLANILIR"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("URETIM_LOKASYON_ANA_RECETEDEN")) Then ayarlar.UretimdeLokasyonAnaReceteden = CBool(dr("URETIM_LOKASYON_ANA_RECETEDEN"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("DOVIZ_AD")) Then ayarlar.VarsayilanDovizAdId = CLng(dr("DOVIZ_AD"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("DOVIZ_KUR_SECIMI")) Then ayarlar.DovizKurSecimiId = CLng(dr("DOVIZ_KUR_SECIMI"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("STOK_FIYAT_AD_VARSAYILAN")) Then ayarlar.StokFiyatAdVarsayilan = CLng(dr("STOK_FIYAT_AD_VARSAYILAN"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("TEVKIF_ALT_LIMIT")) Then ayarlar.TevkifAltLimit = CDec(dr("TEVKIF_ALT_LIMIT"))
                        Catch
                        End Try
                        ' A stored 0 becomes 2, the same default a NULL gets. In KurVer both 2 and
                        ' any unlisted value read the SATIS column.
                        If ayarlar.DovizKurSecimiId = 0 Then ayarlar.DovizKurSecimiId = 2
                    End If
                End Using
            End Using
        Catch ex As Exception
            LogBilgi("AyarlarOku HATA: " & ex.Message)
        End Try
        Return ayarlar
    End Function

    ''' <summary>
    ''' Returns a rate for dovizAd from DOVIZ_KUR_SON. It never returns 0: the default currency,
    ''' currency 0, a missing rate row, a stored rate of 0 and any error all give 1. As a result,
    ''' the later divisions by this rate in UretimFisiOlustur never divide by zero.
    ''' </summary>
    Private Shared Function KurVer(dovizAd As Long, varsayilanDovizAdId As Long, dovizKurSecimiId As Long, conn As SqlConnection, tran As SqlTransaction) As Decimal
        If dovizAd = varsayilanDovizAdId Then Return 1D
        If dovizAd = 0 Then Return 1D
        Try
            Dim kolon As String
            Select Case dovizKurSecimiId
                Case 1
                    kolon = "ALIS"
                Case 2
                    kolon = "SATIS"
                Case 3
                    kolon = "EFEKTIF_ALIS"
                Case 4
                    kolon = "EFEKTIF_SATIS"
                Case Else
                    kolon = "SATIS"
            End Select
            ' ExecuteScalar takes the first column of the first row, so only one rate is used even
            ' if several rows share the currency.
            Using cmd As New SqlCommand("SELECT " & kolon & " FROM DOVIZ_KUR_SON WHERE DOVIZ_AD = @DA", conn, tran)
                cmd.Parameters.AddWithValue("@DA", dovizAd)
                Dim sonuc = cmd.ExecuteScalar()
                If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                    Dim kur As Decimal = CDec(sonuc)
                    ' A stored rate of 0 would zero every amount it multiplies, so it is replaced
                    ' by 1, the same value a missing rate gets.
                    If kur = 0 Then kur = 1D
                    Return kur
                End If
            End Using
        Catch ex As Exception
            LogBilgi("KurVer HATA: DovizAd=" & dovizAd & " | " & ex.Message)
        End Try
        Return 1D
    End Function

    ''' <summary>
    ''' Returns the first positive price for a cost item, trying the location's price list first and
    ''' then the firm's default list. Example: if the location's list gives 0 and the default list
    ''' gives 50, the result is 50. When neither gives a positive value, or anything throws, it
    ''' returns 0.
    ''' </summary>
    Private Shared Function MasrafFiyatAl(stokId As Long, lokasyon As Long, kdvToptan As Decimal, stokFiyatAdVarsayilan As Long, conn As SqlConnection, tran As SqlTransaction) As Decimal
        Try
            ' Once lokasyonun fiyat adi, yoksa varsayilan fiyat adi
            Dim lokasyonFiyatAd As Long = 0
            ' The location's own price list id. A missing location or a NULL value leaves 0, and
            ' the default list is tried next.
            Using cmd As New SqlCommand("SELECT STOK_FIYAT_AD FROM LOKASYON WHERE ID = @LOK", conn, tran)
                cmd.Parameters.AddWithValue("@LOK", lokasyon)
                Dim sonuc = cmd.ExecuteScalar()
                If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                    lokasyonFiyatAd = CLng(sonuc)
                End If
            End Using
            If lokasyonFiyatAd > 0 Then
                Dim fiyat As Decimal = MasrafFiyatSorgula(stokId, lokasyonFiyatAd, kdvToptan, conn, tran)
                If fiyat > 0 Then Return fiyat
            End If
            If stokFiyatAdVarsayilan > 0 Then
                Dim fiyat As Decimal = MasrafFiyatSorgula(stokId, stokFiyatAdVarsayilan, kdvToptan, conn, tran)
                If fiyat > 0 Then Return fiyat
            End If
        Catch ex As Exception
            LogBilgi("MasrafFiyatAl HATA: StokId=" & stokId & " | " & ex.Message)
        End Try
        Return 0D
    End Function

    ''' <summary>
    ''' Reads the first row of the stock's price in the given list and returns it without VAT. A
    ''' price of 0 or less, no row or any error gives 0, which MasrafFiyatAl reads as a signal to
    ''' try the next list.
    ''' </summary>
    Private Shared Function MasrafFiyatSorgula(stokId As Long, stokFiyatAd As Long, kdvToptan As Decimal, conn As SqlConnection, tran As SqlTransaction) As Decimal
        Try
            Using cmd As New SqlCommand("EXEC FIYAT_STOK_KARTINA_TANIMLI_SATIS_FIYATI @STOK_FIYAT_AD=" & stokFiyatAd & ",@STOK=" & stokId, conn, tran)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    If dr.Read() Then
                        Dim fiyat As Decimal = 0
                        Dim kdvDahil As Boolean = False
                        Try
                            If Not IsDBNull(dr("FIYAT")) Then fiyat = CDec(dr("FIYAT"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("KDV_DAHILMI")) Then kdvDahil = CBool(dr("KDV_DAHILMI"))
                        Catch
                        End Try
                        If fiyat > 0 Then
                            ' KDV dahil fiyat ise KDV'siz fiyata cevir
                            If kdvDahil Then
                                ' Strips VAT from an inclusive price: 118 with kdvToptan 18
                                ' becomes 118 / 118 × 100 = 100.
                                fiyat = (fiyat / (100 + kdvToptan)) * 100
                            End If
                            Return fiyat
                        End If
                    End If
                End Using
            End Using
        Catch ex As Exception
            LogBilgi("MasrafFiyatSorgula HATA: " & ex.Message)
        End Try
        Return 0D
    End Function

    ''' <summary>
    ''' Average unit cost for miktar, in base units like the layers' KALAN, taken from the FIFO
    ''' layers in the order the procedure returns them, then scaled by carpan. Quantity beyond the
    ''' layers is priced at the last purchase price. Any error returns 0, and callers treat 0 as
    ''' "use the last purchase price".
    ''' </summary>
    Private Shared Function FifoFiyatAl(stokId As Long, detayId As Long, miktar As Decimal, carpan As Decimal, lokasyon As Long, tarih As String, sonAlisFiyat As Decimal, conn As SqlConnection, tran As SqlTransaction) As Decimal
        Try
            Dim katmanlar As New List(Of Decimal())()
            ' The procedure receives the id reserved for the row being priced; both callers call
            ' this before FisDetayEkle inserts that row. Layers are kept in the order returned, as
            ' FIYAT and KALAN pairs, with missing or DBNull values read as 0.
            Using cmd As New SqlCommand("EXEC FIFO @STOK_ID = @SID, @TARIH = @T, @LOKASYON = @LOK, @FIS_DETAY_ID = @DID", conn, tran)
                cmd.Parameters.AddWithValue("@SID", stokId)
                cmd.Parameters.AddWithValue("@T", tarih)
                cmd.Parameters.AddWithValue("@LOK", lokasyon)
                cmd.Parameters.AddWithValue("@DID", detayId)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim fiyat As Decimal = 0
                        Dim kalan As Decimal = 0
                        Try
                            If Not IsDBNull(dr("FIYAT")) Then fiyat = CDec(dr("FIYAT"))
                        Catch
                        End Try
                        Try
                            If Not IsDBNull(dr("KALAN")) Then kalan = CDec(dr("KALAN"))
                        Catch
                        End Try
                        katmanlar.Add(New Decimal() {fiyat, kalan})
                    End While
                End Using
            End Using

            ' Consumes layers in order until miktar is covered. Example with carpan 1 and miktar
            ' 10: layer (2, 4) adds 8 and leaves 6, then layer (3, 10) covers those 6 and adds 18,
            ' giving a total of 26 and a result of 26 / 10 = 2.6.
            If katmanlar.Count > 0 Then
                Dim toplamTutar As Decimal = 0
                Dim kalanMiktar As Decimal = miktar
                For Each katman In katmanlar
                    Dim katmanFiyat As Decimal = katman(0)
                    Dim katmanKalan As Decimal = katman(1)
                    ' The layer that covers the rest ends the loop, so layers after it are never
                    ' read.
                    If katmanKalan >= kalanMiktar Then
                        toplamTutar += kalanMiktar * katmanFiyat
                        kalanMiktar = 0
                        Exit For
                    End If
                    toplamTutar += katmanKalan * katmanFiyat
                    kalanMiktar -= katmanKalan
                Next
                ' FIFO katmanlari yetmezse kalan miktar son alis fiyatiyla
                If kalanMiktar > 0 Then
                    ' Callers pass sonAlisFiyat already multiplied by carpan, so dividing by
                    ' carpan prices each uncovered base unit at the per-base-unit last price.
                    ' Example: carpan 1, one layer covering 4 of 10 units at 2, last price 5: 8 +
                    ' 6 × 5 = 38, result 3.8.
                    toplamTutar += (kalanMiktar * sonAlisFiyat) / If(carpan > 0, carpan, 1D)
                End If
                ' Guards the division below. With miktar 0 or less the result is 0, and the caller
                ' then falls back to the last purchase price itself.
                If miktar <= 0 Then Return 0D
                ' The average per base unit times carpan gives a price per document unit: an
                ' average of 2.6 with carpan 6 returns 15.6.
                Return (toplamTutar / miktar) * carpan
            End If

            ' With no layers at all, the scaled last purchase price is returned when positive,
            ' which is the same value the callers' own fallback would use.
            If sonAlisFiyat > 0 Then Return sonAlisFiyat
        Catch ex As Exception
            LogBilgi("FifoFiyatAl HATA: StokId=" & stokId & " | " & ex.Message)
        End Try
        Return 0D
    End Function

#End Region

#Region "Alt Receteleri Topla (Recursive)"

    ''' <summary>
    ''' Ust recetenin alt urunlerini tarar. Eger bir alt urun baska bir receteye sahipse
    ''' (ayni lokasyonda), o receteyi de diziye ekler ve recursive olarak devam eder.
    ''' </summary>
    Private Shared Sub AltReceteleriTopla(ustRecete As ReceteBilgi, receteler As List(Of ReceteBilgi), conn As SqlConnection)
        ' Errors anywhere below are only logged. Entries already added to receteler stay, and the
        ' caller still appends the top recipe.
        Try
            ' Ust recete ve lokasyon icin alt recete bilgilerini alan stored procedure
            Dim altReceteBilgileri As New List(Of Object())

            ' All rows are buffered into altReceteBilgileri and the reader is closed before any
            ' other command runs. Unless the connection string enables multiple active result
            ' sets, a connection holds only one open reader, and the loop below issues further
            ' queries and recursive calls on the same connection.
            Using cmd As New SqlCommand("EXECUTE URETIM_RECETE_ALT_RECETELER @ID=" & ustRecete.ReceteId & ",@LOKASYON=" & ustRecete.Lokasyon, conn)
                Using dr As SqlDataReader = cmd.ExecuteReader()
                    While dr.Read()
                        Dim receteId As Long = 0
                        Dim lokasyon As Long = 0
                        Dim miktar As Decimal = 0
                        Dim mevcut As Decimal = 0

                        If Not IsDBNull(dr("ReceteId")) Then receteId = CLng(dr("ReceteId"))
                        If Not IsDBNull(dr("Lokasyon")) Then lokasyon = CLng(dr("Lokasyon"))
                        If Not IsDBNull(dr("Miktar")) Then miktar = CDec(dr("Miktar"))
                        If Not IsDBNull(dr("Mevcut")) Then mevcut = CDec(dr("Mevcut"))

                        ' Each entry holds ReceteId, Lokasyon, Miktar (the need, scaled below by
                        ' carpan) and Mevcut (stock on hand), with DBNull read as 0.
                        altReceteBilgileri.Add(New Object() {receteId, lokasyon, miktar, mevcut})
                    End While
                End Using
            End Using

            ' Ust recetenin orijinal miktarini al (recete master miktari)
            '   carpan = hedefMiktar / orijinalReceteMiktar
            '   altIhtiyac = altReceteIhtiyac * carpan
            Dim ustOrijinalMiktar As Decimal = 0D
            ' A MIKTAR of 0, a NULL or a missing recipe row leaves ustOrijinalMiktar at 0, which
            ' the divisor below replaces with 1.
            Using cmdM As New SqlCommand("SELECT MIKTAR FROM RECETE WHERE ID=" & ustRecete.ReceteId, conn)
                Dim sonuc = cmdM.ExecuteScalar()
                If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                    ustOrijinalMiktar = CDec(sonuc)
                End If
            End Using

            For Each rec In altReceteBilgileri
                Dim altReceteId As Long = CLng(rec(0))
                Dim altLokasyon As Long = CLng(rec(1))
                Dim altToplamIhtiyac As Decimal = CDec(rec(2))
                Dim altMevcut As Decimal = CDec(rec(3))

                ' Carpani orijinal recete miktarina gore hesapla
                Dim carpan As Decimal = ustRecete.HedefMiktar / If(ustOrijinalMiktar > 0, ustOrijinalMiktar, 1D)
                If carpan <= 0 Then carpan = ustRecete.Miktar
                Dim altHedefIhtiyac As Decimal = altToplamIhtiyac * carpan

                ' Sadece mevcut stoktan eksik olan miktar uretilir
                If altMevcut < altHedefIhtiyac Then
                    ' Only the shortage is produced. When stock on hand covers the scaled need,
                    ' the sub-recipe gets no entry and its own sub-recipes are not examined.
                    Dim eksikMiktar As Decimal = altHedefIhtiyac - altMevcut

                    ' Bu alt reçeteyi daha önce listeye eklemiş miyiz?
                    Dim mevcutReceteKaydi As ReceteBilgi = Nothing

                    ' Daha önce eklendiyse üzerine ekliyoruz
                    For Each r As ReceteBilgi In receteler
                        ' An entry matches only on both recipe and location, so the same recipe at
                        ' two locations gives two entries. A match just has its Miktar and
                        ' HedefMiktar raised by the shortage.
                        If r.ReceteId = altReceteId AndAlso r.Lokasyon = altLokasyon Then
                            mevcutReceteKaydi = r
                            Exit For
                        End If
                    Next

                    If mevcutReceteKaydi IsNot Nothing Then
                        mevcutReceteKaydi.Miktar += eksikMiktar
                        mevcutReceteKaydi.HedefMiktar += eksikMiktar
                    Else
                        ' Yeni alt reçete eklenecek
                        Dim altAnaUrun As ReceteAnaUrunBilgi = AnaUrunAl(altReceteId, conn)
                        If altAnaUrun IsNot Nothing Then
                            Dim yeniAltRecete As New ReceteBilgi()
                            yeniAltRecete.ReceteId = altReceteId
                            yeniAltRecete.Lokasyon = altLokasyon
                            yeniAltRecete.Miktar = eksikMiktar
                            yeniAltRecete.HedefMiktar = eksikMiktar
                            yeniAltRecete.AltRecete = True
                            yeniAltRecete.AnaUrun = altAnaUrun
                            receteler.Add(yeniAltRecete)

                            ' Recursion follows, so entries enter receteler depth-first: each
                            ' sub-recipe is followed by its own sub-recipes before its next
                            ' sibling.
                            LogBilgi("Alt recete bulundu: ReceteId=" & altReceteId & " Miktar=" & eksikMiktar)

                            ' Bu alt recetenin de alt recetelerini recursive olarak tara
                            AltReceteleriTopla(yeniAltRecete, receteler, conn)
                        End If
                    End If
                End If
            Next

        Catch ex As Exception
            LogBilgi("AltReceteleriTopla hata: " & ex.Message)
        End Try
    End Sub

#End Region

#Region "Uretim Fisi Olusturma"

    ''' <summary>
    ''' Builds one production document for receteler inside one transaction. Stage 1 writes a main
    ''' row and sub-product rows per recipe and totals each recipe's cost. An optional pass then
    ''' reprices rows of products made by sub-recipes, and stage 2 puts cost on main or output rows
    ''' and updates last prices. Cost-item movements are cleared and withholding recomputed, then
    ''' recipe and finance records are written and a final procedure runs before commit. Any
    ''' exception rolls back and is rethrown.
    ''' </summary>
    Private Shared Sub UretimFisiOlustur(receteler As List(Of ReceteBilgi), lokasyon As Long, personel As Long, satisFisId As Long, pcId As Long, cari As Long, cariAdres As Long, proje As Long, conn As SqlConnection, altRecetelerUretilir As Boolean)

        LogBilgi("UretimFisiOlustur BASLADI - ReceteSayisi:" & receteler.Count & " Lokasyon:" & lokasyon & " PcId:" & pcId)

        ' Transaction baslat
        Dim tran As SqlTransaction = conn.BeginTransaction()

        Try
            ' Ayarlari oku (transaction icinde)
            Dim ayarlar As UretimAyarlar = AyarlarOku(conn, tran)

            ' Cari tevkifat bilgisini cariden cek
            If cari > 0 Then
                ' CariTevkif stays False when cari is 0 or less, the CARI row is missing, the
                ' value is NULL or the read fails. While it is False, no row gets withholding.
                Try
                    Using cmdCari As New SqlCommand("SELECT TOP 1 TEVKIFAT FROM CARI WHERE ID=@ID", conn, tran)
                        cmdCari.Parameters.AddWithValue("@ID", cari)
                        Dim cariTevkifObj = cmdCari.ExecuteScalar()
                        If cariTevkifObj IsNot Nothing AndAlso Not IsDBNull(cariTevkifObj) Then
                            ayarlar.CariTevkif = CBool(cariTevkifObj)
                        End If
                    End Using
                Catch
                End Try
            End If

            LogBilgi("Ayarlar: StokMaliyetTurleri=" & ayarlar.StokMaliyetTurleri & " UretimdeSonAlis=" & ayarlar.UretimdeSonAlisFiyatiniMaliyetOlarakKullan & " LokasyonAnaReceteden=" & ayarlar.UretimdeLokasyonAnaReceteden & " VarsayilanDovizAd=" & ayarlar.VarsayilanDovizAdId & " DovizKurSecimi=" & ayarlar.DovizKurSecimiId & " TevkifAltLimit=" & ayarlar.TevkifAltLimit & " CariTevkif=" & ayarlar.CariTevkif)

            ' FIS ID al (transaction icinde)
            Dim fisId As Long = SequensVer("FIS", pcId, conn, tran)
            LogBilgi("FIS ID=" & fisId)
            ' The FIS id comes from SEQUENS_VER inside the transaction. A value of 0 or less means
            ' no id, so the transaction is rolled back and the method returns without throwing.
            If fisId <= 0 Then
                LogBilgi("FIS ID alinamadi, rollback")
                tran.Rollback()
                Return
            End If

            Dim tarihSimdi As DateTime = DateTime.Now
            ' One timestamp string serves the FIS and FIS_DETAY dates, FIFO, SON_FIYAT_GUNCELLE
            ' and the finance rows, so they all share the same instant; only URETIM_TARIHI in
            ' FisDetayEkle takes its own DateTime.Now.
            Dim tarihStr As String = tarihSimdi.ToString("yyyy-MM-dd HH:mm:ss.fff")

            ' FIS kaydini olustur
            Using cmd As New SqlCommand("INSERT INTO FIS (ID, FIS_TURU, LOKASYON, BELGENO, FIS_TARIHI, ISLEM_TARIHI, DOVIZ_AD, DOVIZ_KUR, SATIR_TOPLAM, SATIR_ISKONTO_TOPLAM, FIS_ISKONTO_ORAN, FIS_ISKONTO_TOPLAM, KDV_TOPLAM, GENELTOPLAM, DURUM, CARI_PERSONEL, CARI, CARI_ADRES, GONDERIM_ADRESI, PROJE, ACIKLAMA, VADE_SECENEKLERI) VALUES (@ID, 24, @LOKASYON, @BELGENO, @TARIH, @TARIH, @DOVIZ_AD, 1, 0, 0, 0, 0, 0, 0, 1, @PERSONEL, @CARI, @CARI_ADRES, @CARI_ADRES, @PROJE, @ACIKLAMA, 17)", conn, tran)
                ' The header is written with zero totals and the default currency at rate 1. Rows
                ' are priced afterwards, and this method does not update the header totals.
                cmd.Parameters.AddWithValue("@ID", fisId)
                cmd.Parameters.AddWithValue("@LOKASYON", lokasyon)
                ' BELGENO joins the sale and production ids: sale 500 and FIS 900 give
                ' POS-500-900. The finance header reuses the same text.
                cmd.Parameters.AddWithValue("@BELGENO", "POS-" & satisFisId.ToString() & "-" & fisId.ToString())
                cmd.Parameters.AddWithValue("@DOVIZ_AD", ayarlar.VarsayilanDovizAdId)
                cmd.Parameters.AddWithValue("@TARIH", tarihStr)
                cmd.Parameters.AddWithValue("@PERSONEL", personel)
                cmd.Parameters.AddWithValue("@CARI", cari)
                cmd.Parameters.AddWithValue("@CARI_ADRES", cariAdres)
                cmd.Parameters.AddWithValue("@PROJE", proje)
                cmd.Parameters.AddWithValue("@ACIKLAMA", "POS otomatik uretim - Satis FIS: " & satisFisId.ToString())
                cmd.ExecuteNonQuery()
            End Using

            ' Fis detay satir no siralamasi (recete bazinda)
            Dim satirNoSayac As Integer = 1

            ' Her recete icin ayri kayit tutulur
            Dim receteDetayId As New Dictionary(Of Long, Long) ' ReceteId -> FisDetay.ID (ana ürün ID)
            ' The dictionaries are keyed by ReceteId and filled only for recipes whose main row
            ' was written, so later passes test ContainsKey before using them. satirNoSayac,
            ' above, numbers rows across all recipes in writing order and does not advance for
            ' skipped recipes.
            Dim receteMaliyet As New Dictionary(Of Long, Decimal) ' ReceteId -> toplam maliyet
            Dim receteStokBilgi As New Dictionary(Of Long, StokBilgi) ' ReceteId -> StokBilgi
            Dim receteAnaUrun As New Dictionary(Of Long, ReceteAnaUrunBilgi) ' ReceteId -> Ana urun bilgisi
            Dim receteUretimMiktar As New Dictionary(Of Long, Decimal) ' ReceteId -> ana urun miktari
            Dim masrafTutar As New Dictionary(Of Long, Decimal) ' Masraf StokId -> toplam tutar

            ' Asama 1: Tum ana urunleri ve alt urunleri yaz
            For Each recete In receteler
                ' The main-product data comes from the entry built before the transaction and is
                ' not reread here.
                Dim anaUrun As ReceteAnaUrunBilgi = recete.AnaUrun
                Dim receteId As Long = recete.ReceteId
                Dim uretilenMiktar As Decimal = recete.Miktar
                ' uretilenMiktar keeps the entry's quantity, while anaMiktar may be scaled by
                ' HK_MIKTAR_FIS below. Type 1 recipes size their rows from anaMiktar, and type 2
                ' sub-products use uretilenMiktar.
                Dim anaMiktar As Decimal = uretilenMiktar

                ' HK_MIKTAR_FIS birim boyut carpani olabiliyor (RECETE tablosundan)
                If anaUrun.HK_MIKTAR_FIS IsNot Nothing AndAlso anaUrun.HK_MIKTAR_FIS <> "" Then
                    Dim hkCarpan As Decimal = 0
                    ' Decimal.TryParse uses the current culture here. Example: HK_MIKTAR_FIS "2"
                    ' with Miktar 3 gives anaMiktar 6. Text that does not parse, or a value of 0
                    ' or less, leaves the quantity unscaled.
                    If Decimal.TryParse(anaUrun.HK_MIKTAR_FIS, hkCarpan) AndAlso hkCarpan > 0 Then
                        anaMiktar = anaMiktar * hkCarpan
                    End If
                End If

                ' Alt urunleri al
                Dim altUrunler As List(Of ReceteAltUrunBilgi) = AltUrunleriAl(receteId, recete.Lokasyon, conn, tran)
                LogBilgi("ReceteId=" & receteId & " AltUrunSayisi=" & altUrunler.Count & " RECETE_TIPI=" & anaUrun.RECETE_TIPI)

                ' A recipe without sub products gets no rows and no dictionary entries, so
                ' repricing and stage 2 both pass it by, but it still gets a FIS_RECETE record at
                ' the end.
                If altUrunler.Count = 0 Then
                    LogBilgi("Alt urun bulunamadi, recete atlaniyor")
                    Continue For
                End If

                ' Ana urunun verim ve carpani
                Dim verim As Decimal = If(anaUrun.MIKTAR > 0, anaUrun.MIKTAR, 1D)
                ' verim is the recipe's output quantity, used to turn per-batch sub-product
                ' amounts into amounts for anaMiktar. A verim of 0 or less counts as 1, as does a
                ' CARPAN of 0 or less.
                Dim anaCarpan As Decimal = If(anaUrun.CARPAN > 0, anaUrun.CARPAN, 1D)

                ' Ana urun detay ID
                Dim anaStokDetayId As Long = SequensVer("FIS_DETAY", pcId, conn, tran)

                ' Ana urun stok bilgisi ve kuru
                Dim anaStokBilgi As StokBilgi = StokBilgiAl(anaUrun.STOK, conn, tran)
                ' dovizKur is the rate of the main product's currency and becomes the KUR of the
                ' main row; sub rows always use the default currency instead.
                Dim dovizKur As Decimal = KurVer(anaUrun.DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)

                ' Ana urun uretilen mi?
                Dim anaUretilenMi As Integer = If(anaUrun.RECETE_TIPI = 1, 1, 0)

                ' Ana urun birim maliyeti
                Dim anaBirimMaliyet As Decimal = 0D

                ' Ana urun maliyeti yalnizca maliyet blogunda ve maliyetler elle girilmiyorsa hesaplanir
                If anaUrun.RECETE_TIPI = 2 AndAlso Not anaUrun.MALIYETLER_ELLE_GIRILIR Then
                    ' Only a type 2 recipe without manual costs prices its main row here. For type
                    ' 1, or with MALIYETLER_ELLE_GIRILIR set, the main row starts at price 0, and
                    ' type 1 gets its real price in stage 2.
                    If anaStokBilgi.STOK_CINSI = 4 Then
                        ' Masraf urunu (hizmet vs): sabit masraf fiyatini kullan
                        anaBirimMaliyet = MasrafFiyatAl(anaUrun.STOK, recete.Lokasyon, anaStokBilgi.KDV_TOPTAN, ayarlar.StokFiyatAdVarsayilan, conn, tran)
                        ' The list price is multiplied by the main carpan, as the last-price
                        ' branches below also do.
                        anaBirimMaliyet *= anaCarpan
                    ElseIf ayarlar.StokMaliyetTurleri = 2 OrElse ayarlar.UretimdeSonAlisFiyatiniMaliyetOlarakKullan Then
                        ' Son alis fiyatini kullan (FIFO yerine)
                        anaBirimMaliyet = anaStokBilgi.SON_ALIS_FIYATI * anaCarpan
                    Else
                        ' FIFO ile ana urun maliyeti
                        Dim anaFifoMaliyet As Decimal = FifoFiyatAl(anaUrun.STOK, anaStokDetayId, anaMiktar * anaCarpan, anaCarpan, recete.Lokasyon, tarihStr, anaStokBilgi.SON_ALIS_FIYATI * anaCarpan, conn, tran)
                        If anaFifoMaliyet > 0 Then
                            anaBirimMaliyet = anaFifoMaliyet
                        Else
                            anaBirimMaliyet = anaStokBilgi.SON_ALIS_FIYATI * anaCarpan
                        End If
                    End If
                End If

                ' Son alis fiyati ve yerel karsiligi
                Dim anaSonAlisFiyati As Decimal = anaStokBilgi.SON_ALIS_FIYATI * anaCarpan
                ' The purchase currency can differ from the product's own currency, so this rate
                ' is looked up separately from dovizKur.
                Dim anaSonAlisDovizKur As Decimal = KurVer(anaStokBilgi.SON_ALIS_DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)
                ' These are the last purchase price per document unit and its value at the
                ' purchase currency's rate. They go on the main row and, for type 1, stage 2
                ' rewrites them with the same values.
                Dim anaSonAlisYerelFiyat As Decimal = anaSonAlisFiyati * anaSonAlisDovizKur

                LogBilgi("ANA URUN YAZILIYOR: DetayId=" & anaStokDetayId & " Stok=" & anaUrun.STOK & " Uretilenmi=" & anaUretilenMi & " Fiyat=" & anaBirimMaliyet & " Miktar=" & anaMiktar & " Kur=" & dovizKur)
                ' The main row carries no cost ratio, KAB, fire or manual flag. Its barcode is the
                ' recipe's BARKOD unless that is Nothing. Its URETILENMI is 1 only for type 1, so
                ' FisDetayEkle books a type 2 main row as a stock exit unless its kind is 4 or 9.
                FisDetayEkle(conn, tran, anaStokDetayId, fisId, anaUrun.STOK, anaUrun.STOK_BIRIM, anaUrun.DOVIZ_AD, recete.Lokasyon,
                    anaMiktar, anaCarpan, anaUretilenMi, satirNoSayac, tarihStr,
                    If(anaUrun.BARKOD, anaStokBilgi.BARKOD), anaStokBilgi.KOLI_BARKODU, anaBirimMaliyet,
                    anaStokBilgi.KDV_TOPTAN, anaStokBilgi.STOK_CINSI, anaStokBilgi.KOD,
                    personel, anaSonAlisFiyati, anaSonAlisYerelFiyat, receteId, 0D, If(anaUrun.HK_MIKTAR_FIS, ""), 0,
                    anaStokBilgi.OTV_ORAN, anaStokBilgi.OTV_TUTAR, anaStokBilgi.TEVKIF, False, 0D, dovizKur, ayarlar.TevkifAltLimit, ayarlar.CariTevkif)
                LogBilgi("ANA URUN YAZILDI OK")

                satirNoSayac += 1
                ' Recorded only after the insert succeeded; receteMaliyet gets its real value once
                ' all sub rows are written.
                receteDetayId(receteId) = anaStokDetayId
                receteMaliyet(receteId) = 0
                receteStokBilgi(receteId) = anaStokBilgi
                receteAnaUrun(receteId) = anaUrun
                receteUretimMiktar(receteId) = anaMiktar

                Dim toplamMaliyet As Decimal = 0D
                ' A type 2 recipe starts from its main row's own cost, quantity × price × rate. A
                ' type 1 recipe starts at 0 and builds its cost from the sub rows below.
                If anaUrun.RECETE_TIPI = 2 Then
                    toplamMaliyet = anaMiktar * anaBirimMaliyet * dovizKur
                End If

                For Each altUrun As ReceteAltUrunBilgi In altUrunler

                    ' Each sub row gets its id before pricing so FIFO can receive it, as with the
                    ' main row.
                    Dim altStokDetayId As Long = SequensVer("FIS_DETAY", pcId, conn, tran)

                    ' Alt urun miktari hesapla
                    Dim altMiktar As Decimal = 0D
                    Dim altOranFiyat As Decimal = 0D

                    ' Type 1 example: anaMiktar 6, verim 3, sub MIKTAR 2. With quantity type 1 the
                    ' row quantity is 6 × 2 / 3 = 4. With any other type the row quantity is 6,
                    ' and MIKTAR instead becomes a unit price of 2 / 3.
                    If anaUrun.RECETE_TIPI = 1 Then
                        ' Uretilen: alt urunler tuketilir
                        If altUrun.RECETE_MIKTAR_TURU = 1 Then
                            altMiktar = (anaMiktar * altUrun.MIKTAR) / verim
                        Else
                            altMiktar = anaMiktar
                            altOranFiyat = altUrun.MIKTAR / verim
                        End If
                    Else
                        ' Maliyet bloğu: alt urunler maliyet parcasi
                        If altUrun.RECETE_MIKTAR_TURU = 1 Then
                            ' Type 2 scales by uretilenMiktar, without verim or the HK_MIKTAR_FIS
                            ' factor: uretilenMiktar 3 with MIKTAR 2 gives 6. Otherwise the row
                            ' quantity is 3 and MIKTAR itself is the unit price.
                            altMiktar = uretilenMiktar * altUrun.MIKTAR
                        Else
                            altMiktar = uretilenMiktar
                            altOranFiyat = altUrun.MIKTAR
                        End If
                    End If

                    ' URETILENMI belirle
                    Dim altUretilenMi As Integer
                    ' FisDetayEkle books URETILENMI 1 and 2 as stock entries and 0 as an exit.
                    ' Value 2 marks RECETE_GIRDI_CIKTI 2 in both recipe types, and only URETILENMI
                    ' 2 rows receive the stage 2 distribution and output last-price update. Only a
                    ' type 2 recipe can give a sub row 1, when RECETE_GIRDI_CIKTI is neither 1 nor
                    ' 2.
                    If anaUrun.RECETE_TIPI = 1 Then
                        If altUrun.RECETE_GIRDI_CIKTI = 2 Then
                            altUretilenMi = 2
                        Else
                            altUretilenMi = 0
                        End If
                    Else ' RECETE_TIPI = 2
                        If altUrun.RECETE_GIRDI_CIKTI = 2 Then
                            altUretilenMi = 2
                        ElseIf altUrun.RECETE_GIRDI_CIKTI = 1 Then
                            altUretilenMi = 0
                        Else
                            altUretilenMi = 1
                        End If
                    End If

                    ' A sub CARPAN of 0 or less counts as 1 in quantity, price and stock movement
                    ' alike.
                    Dim altCarpan As Decimal = If(altUrun.CARPAN > 0, altUrun.CARPAN, 1D)
                    ' Each sub product triggers its own STOK_ARA and price procedure calls, even
                    ' when the same stock appears in several recipes.
                    Dim altStokBilgi As StokBilgi = StokBilgiAl(altUrun.STOK, conn, tran)

                    ' Fire hesapla
                    Dim altFire As Decimal = 0D
                    ' Fire and the KAB count below follow the quantity's scale. Fire applies only
                    ' to type 1: FIRE 0.3 with verim 3 and anaMiktar 6 gives 0.6. KAB multiplies
                    ' anaMiktar (type 1) or uretilenMiktar by the recipe KAB, and CInt rounds
                    ' halves to even, so 2.5 becomes 2 and 3.5 becomes 4.
                    If anaUrun.RECETE_TIPI = 1 Then
                        altFire = (altUrun.FIRE / verim) * anaMiktar
                    End If

                    ' KAB hesapla
                    Dim altKab As Integer = CInt(If(anaUrun.RECETE_TIPI = 1, anaMiktar, uretilenMiktar) * altUrun.KAB)

                    ' Doviz
                    Dim altDovizAd As Long = ayarlar.VarsayilanDovizAdId
                    ' altDovizAd is always the default currency, so KurVer returns 1 at its first
                    ' check and every sub row carries rate 1.
                    Dim altDovizKur As Decimal = KurVer(altDovizAd, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)

                    ' Alt urun fiyati
                    Dim altFiyat As Decimal = 0D
                    Dim altSonAlisFiyati As Decimal = altStokBilgi.SON_ALIS_FIYATI
                    ' Price precedence: a manual cost takes a non-zero recipe FIYAT and otherwise
                    ' stays 0. Otherwise the order is a non-zero recipe FIYAT, the ratio price, a
                    ' cost-item list price, the last purchase price when the settings ask for it,
                    ' and FIFO. Example: FIYAT 0 with altOranFiyat 2/3 gives 2/3, whatever the
                    ' stock's costs.
                    If altUrun.MALIYET_ELLE_GIRILDI Then
                        ' Maliyet elle girilmisse recetedeki fiyat esas alinir
                        If altUrun.FIYAT <> 0 Then
                            altFiyat = altUrun.FIYAT
                        End If
                    ElseIf altUrun.FIYAT <> 0 Then
                        altFiyat = altUrun.FIYAT
                    ElseIf altOranFiyat <> 0 Then
                        altFiyat = altOranFiyat
                    ElseIf altStokBilgi.STOK_CINSI = 4 Then
                        ' Masraf urunu: sabit masraf fiyati
                        altFiyat = MasrafFiyatAl(altUrun.STOK, altUrun.LOKASYON, altStokBilgi.KDV_TOPTAN, ayarlar.StokFiyatAdVarsayilan, conn, tran) * altCarpan
                    ElseIf ayarlar.StokMaliyetTurleri = 2 OrElse ayarlar.UretimdeSonAlisFiyatiniMaliyetOlarakKullan Then
                        altFiyat = altSonAlisFiyati * altCarpan
                    Else
                        ' As for the main product, FIFO gets base units and the scaled last price,
                        ' and a result of 0 falls back to that same scaled last price.
                        Dim altFifoMaliyet As Decimal = FifoFiyatAl(altUrun.STOK, altStokDetayId, altMiktar * altCarpan, altCarpan, altUrun.LOKASYON, tarihStr, altSonAlisFiyati * altCarpan, conn, tran)
                        If altFifoMaliyet > 0 Then
                            altFiyat = altFifoMaliyet
                        Else
                            altFiyat = altSonAlisFiyati * altCarpan
                        End If
                    End If

                    ' Alt urun lokasyonu
                    Dim altLokasyon As Long = altUrun.LOKASYON
                    ' Later rules override earlier ones. The sub product's own location comes
                    ' first, then the document location when the recipe sets
                    ' GIRIS_CIKIS_URETIM_LOKASYONUNDAN. Last, a type 1 recipe with the
                    ' URETIM_LOKASYON_ANA_RECETEDEN setting uses the recipe entry's location when
                    ' positive.
                    If anaUrun.GIRIS_CIKIS_URETIM_LOKASYONUNDAN Then
                        altLokasyon = lokasyon
                    End If
                    If anaUrun.RECETE_TIPI = 1 AndAlso ayarlar.UretimdeLokasyonAnaReceteden AndAlso recete.Lokasyon > 0 Then
                        altLokasyon = recete.Lokasyon
                    End If

                    Dim altStokBirim As Long = If(anaUrun.RECETE_TIPI = 1, altUrun.STOK_BIRIM, If(altStokBilgi.STOK_BIRIM_SP > 0, altStokBilgi.STOK_BIRIM_SP, altUrun.STOK_BIRIM))

                    ' Belge tarihindeki son alis fiyati ve yerel karsiligi
                    Dim altBirimSonAlisFiyati As Decimal = altStokBilgi.SON_ALIS_FIYATI * altCarpan
                    ' As on the main row, the last purchase price is held per document unit and
                    ' converted at the purchase currency's rate.
                    Dim altSonAlisDovizKur As Decimal = KurVer(altStokBilgi.SON_ALIS_DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)
                    Dim altBelgeSonKurdaYerel As Decimal = altBirimSonAlisFiyati * altSonAlisDovizKur

                    ' MALIYET_ORANI is a percentage turned into a fraction, so 25 becomes 0.25.
                    ' The stage 2 distribution multiplies the recipe's total cost by it, and type
                    ' 1 rows carry 0.
                    Dim altReceteMaliyetOrani As Decimal = If(anaUrun.RECETE_TIPI = 1, 0D, altUrun.MALIYET_ORANI / 100)

                    LogBilgi("ALT URUN YAZILIYOR: DetayId=" & altStokDetayId & " Stok=" & altUrun.STOK & " Uretilenmi=" & altUretilenMi & " Fiyat=" & altFiyat & " Miktar=" & altMiktar & " Lokasyon=" & altLokasyon & " DovizAd=" & altDovizAd & " Kur=" & altDovizKur)
                    FisDetayEkle(conn, tran, altStokDetayId, fisId, altUrun.STOK, altStokBirim, altDovizAd, altLokasyon,
                        altMiktar, altCarpan, altUretilenMi, satirNoSayac, tarihStr,
                        If(altUrun.BARKOD, altStokBilgi.BARKOD), altStokBilgi.KOLI_BARKODU, altFiyat,
                        altStokBilgi.KDV_TOPTAN, altStokBilgi.STOK_CINSI, altStokBilgi.KOD,
                        personel, altBirimSonAlisFiyati, altBelgeSonKurdaYerel, receteId, altReceteMaliyetOrani, If(altUrun.HK_MIKTAR_FIS, ""), altKab,
                        altStokBilgi.OTV_ORAN, altStokBilgi.OTV_TUTAR, altStokBilgi.TEVKIF, altUrun.MALIYET_ELLE_GIRILDI, altFire, altDovizKur, ayarlar.TevkifAltLimit, ayarlar.CariTevkif)
                    LogBilgi("ALT URUN YAZILDI OK")

                    ' Masraf stok cinslerindeki (4, 9) urunlerin KDV dahil tutarlari toplanir
                    If altStokBilgi.STOK_CINSI = 4 OrElse altStokBilgi.STOK_CINSI = 9 Then
                        ' Cost kinds 4 and 9 add their VAT-inclusive amount to masrafTutar, keyed
                        ' by stock, so one cost item sums across all recipes of the document.
                        ' Example: price 10, KDV 20, quantity 3, rate 1 gives 12 × 3 = 36.
                        Dim altKdvDahilFiyat As Decimal = (altFiyat / 100) * (100 + altStokBilgi.KDV_TOPTAN)
                        Dim altKdvDahilTutar As Decimal = (altMiktar * altKdvDahilFiyat) * altDovizKur
                        If masrafTutar.ContainsKey(altUrun.STOK) Then
                            masrafTutar(altUrun.STOK) += altKdvDahilTutar
                        Else
                            masrafTutar(altUrun.STOK) = altKdvDahilTutar
                        End If
                    End If

                    ' Uretilen recetede tuketilenler maliyete eklenir, yan urunler dusulur
                    If anaUrun.RECETE_TIPI = 1 Then
                        ' Type 1 cost: consumed rows (0) add quantity × price × rate, and output
                        ' rows (2) subtract it. Example: 4 × 5 consumed and 1 × 3 output give 17.
                        ' Type 2 sub rows add nothing here, so a type 2 total stays at its main
                        ' row's cost.
                        Dim altToplamMaliyet As Decimal = (altMiktar * altFiyat) * altDovizKur
                        If altUretilenMi = 0 Then
                            toplamMaliyet = toplamMaliyet + altToplamMaliyet
                        ElseIf altUretilenMi = 2 Then
                            toplamMaliyet = toplamMaliyet - altToplamMaliyet
                        End If
                    End If

                    ' Row numbers advance once per written row, main and sub alike, continuing
                    ' across recipes.
                    satirNoSayac += 1
                Next

                ' Recete maliyetini kaydet
                receteMaliyet(receteId) = toplamMaliyet
            Next

            ' Alt receteler uretiliyorsa alt recete urunlerinin ust recetelerdeki fiyatlarini guncelle
            If altRecetelerUretilir AndAlso receteler.Count > 1 Then
                ' Runs after every row is written, so a parent's row for a product made by a
                ' sub-recipe already exists and can be repriced whatever order the entries were
                ' written in.
                For Each r As ReceteBilgi In receteler
                    Dim rid As Long = r.ReceteId
                    If receteMaliyet.ContainsKey(rid) Then
                        Dim toplamMaliyet As Decimal = receteMaliyet(rid)
                        Dim uretimMiktar As Decimal = receteUretimMiktar(rid)
                        ' Recipes whose stage 1 cost or main quantity is 0 or less leave the
                        ' parent rows at their stage 1 price.
                        If uretimMiktar > 0 AndAlso toplamMaliyet > 0 Then
                            Dim rKur As Decimal = KurVer(receteAnaUrun(rid).DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)
                            ' Total cost per unit, divided by the product's currency rate.
                            ' Example: cost 20 for 4 units at rate 1 gives 5, which becomes FIYAT
                            ' on the parent rows that consume this product.
                            Dim birimMaliyet As Decimal = (toplamMaliyet / uretimMiktar) / rKur
                            ' Bu urunun diger recetelerdeki satirlarinin FIYAT'ini guncelle
                            Dim anaStokId As Long = receteAnaUrun(rid).STOK
                            ' Reprices the rows where this recipe's product is consumed by other
                            ' recipes. URETILENMI<>1 skips main-product rows and RECETE<>@RID
                            ' skips the recipe's own rows. Every derived column is recomputed from
                            ' the new FIYAT with the same formulas FisDetayEkle uses, so the row
                            ' stays consistent with its price. TOPLAM_TEVKIF alone is recomputed
                            ' later, once every price is final.
                            Using cmdFiyat As New SqlCommand("UPDATE FIS_DETAY SET FIYAT=@F, DAHIL_FIYAT=@F/100*(100+KDV_TOPTAN), TUTAR=MIKTAR_FIS*@F*KUR, DAHIL_TUTAR=MIKTAR_FIS*(@F/100*(100+KDV_TOPTAN))*KUR, TOPLAM_OTV=(MIKTAR_FIS*@F*KUR/100*OTV_ORAN)+OTV_TUTAR*MIKTAR_FIS, TOPLAM_KDV_MATRAHI=MIKTAR_FIS*@F*KUR+(MIKTAR_FIS*@F*KUR/100*OTV_ORAN)+OTV_TUTAR*MIKTAR_FIS, TOPLAM_KDV=(MIKTAR_FIS*@F*KUR+(MIKTAR_FIS*@F*KUR/100*OTV_ORAN)+OTV_TUTAR*MIKTAR_FIS)/100*KDV_TOPTAN, HESAPLANAN_FIYAT=@F, YEREL_FIYAT=@F*KUR WHERE FIS=@FIS AND STOK=@STOK AND URETILENMI<>1 AND RECETE<>@RID", conn, tran)
                                cmdFiyat.Parameters.AddWithValue("@F", birimMaliyet)
                                cmdFiyat.Parameters.AddWithValue("@FIS", fisId)
                                cmdFiyat.Parameters.AddWithValue("@STOK", anaStokId)
                                cmdFiyat.Parameters.AddWithValue("@RID", rid)
                                cmdFiyat.ExecuteNonQuery()
                            End Using
                        End If
                    End If
                Next

                ' Ust recetelerin maliyetini fis detaylarindaki tutarlardan yeniden hesapla
                For Each r As ReceteBilgi In receteler
                    ' Only top recipes are recalculated; sub-recipes keep their stage 1 totals,
                    ' which the pass above has already used.
                    If r.AltRecete Then Continue For
                    Dim rid As Long = r.ReceteId
                    Dim ustFiyatToplami As Decimal = 0D
                    ' Summing from the rows picks up the repriced values: consumed rows add TUTAR,
                    ' output rows subtract it, and rows with URETILENMI 1 count 0. For a type 2
                    ' top recipe this takes in its main row and any sub rows with URETILENMI 0.
                    ' With no matching rows, SUM gives NULL and the total becomes 0.
                    Using cmdUst As New SqlCommand("SELECT SUM(CASE WHEN URETILENMI=0 THEN TUTAR WHEN URETILENMI=2 THEN -TUTAR ELSE 0 END) FROM FIS_DETAY WHERE FIS=@FIS AND RECETE=@RID AND URETILENMI<>1", conn, tran)
                        cmdUst.Parameters.AddWithValue("@FIS", fisId)
                        cmdUst.Parameters.AddWithValue("@RID", rid)
                        Dim ustFiyatObj = cmdUst.ExecuteScalar()
                        If ustFiyatObj IsNot Nothing AndAlso Not IsDBNull(ustFiyatObj) Then ustFiyatToplami = CDec(ustFiyatObj)
                    End Using
                    receteMaliyet(rid) = ustFiyatToplami
                Next
            End If

            ' Asama 2: Ana urun ve cikti fiyatlarini maliyete gore guncelle
            ' Stage 2: type 1 puts the accumulated cost on the main row, and type 2 spreads it
            ' over its output rows. Both then refresh the product's last price and cost.
            For Each recete In receteler
                Dim receteId As Long = recete.ReceteId

                ' Recipes skipped in stage 1 have no entries and are passed over.
                If receteMaliyet.ContainsKey(receteId) Then
                    Dim toplamMaliyet As Decimal = receteMaliyet(receteId)
                    ' anaMiktar is the scaled main quantity stored in stage 1, the same one the
                    ' main row was written with.
                    Dim anaMiktar As Decimal = receteUretimMiktar(receteId)
                    Dim anaStokBilgi As StokBilgi = receteStokBilgi(receteId)
                    Dim anaUrun As ReceteAnaUrunBilgi = receteAnaUrun(receteId)
                    Dim anaCarpan As Decimal = If(anaUrun.CARPAN > 0, anaUrun.CARPAN, 1D)
                    ' The rate of the main product's currency is looked up again here rather than
                    ' carried over from stage 1.
                    Dim anaKur As Decimal = KurVer(anaUrun.DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)

                    If anaUrun.RECETE_TIPI = 1 Then
                        If anaMiktar > 0 AndAlso toplamMaliyet > 0 Then
                            ' Example at rate 1: cost 17 over 4 units gives a price of 4.25, and
                            ' KDV 20 makes the inclusive price 5.1. TUTAR is 4 × 4.25 = 17, so it
                            ' reproduces the total; with no OTV the base is 17 and the VAT is 3.4.
                            Dim birimMaliyet As Decimal = (toplamMaliyet / anaMiktar) / anaKur
                            Dim birimDahilMaliyet As Decimal = (birimMaliyet / 100) * (100 + anaStokBilgi.KDV_TOPTAN)
                            Dim toplamTutar As Decimal = (anaMiktar * birimMaliyet) * anaKur
                            Dim toplamDahilTutar As Decimal = (anaMiktar * birimDahilMaliyet) * anaKur
                            Dim toplamOtv As Decimal = (toplamTutar / 100) * anaStokBilgi.OTV_ORAN + anaStokBilgi.OTV_TUTAR * anaMiktar
                            Dim kdvMatrahi As Decimal = toplamTutar + toplamOtv
                            Dim toplamKdv As Decimal = (kdvMatrahi / 100) * anaStokBilgi.KDV_TOPTAN
                            Dim sonAlisKur As Decimal = KurVer(anaStokBilgi.SON_ALIS_DOVIZ_AD, ayarlar.VarsayilanDovizAdId, ayarlar.DovizKurSecimiId, conn, tran)
                            Dim belgeSonAlis As Decimal = anaStokBilgi.SON_ALIS_FIYATI * anaCarpan
                            Dim yerelKarsi As Decimal = belgeSonAlis * sonAlisKur
                            Dim yerelFiyat As Decimal = birimMaliyet * anaKur

                            Using cmdFis As New SqlCommand("UPDATE FIS_DETAY SET FIYAT=@FIYAT, DAHIL_FIYAT=@DAHIL_FIYAT, TUTAR=@TUTAR, DAHIL_TUTAR=@DAHIL_TUTAR, TOPLAM_OTV=@TOPLAM_OTV, TOPLAM_KDV_MATRAHI=@KDV_MATRAHI, TOPLAM_KDV=@KDV, HESAPLANAN_FIYAT=@FIYAT, YEREL_KARSI_FIYAT=@YEREL_KARSI, YEREL_FIYAT=@YEREL_FIYAT, BELGE_TARIHINDEKI_SON_ALIS_FIYATI=@SON_ALIS WHERE ID=@ID", conn, tran)
                                cmdFis.Parameters.AddWithValue("@FIYAT", birimMaliyet)
                                cmdFis.Parameters.AddWithValue("@DAHIL_FIYAT", birimDahilMaliyet)
                                cmdFis.Parameters.AddWithValue("@TUTAR", toplamTutar)
                                cmdFis.Parameters.AddWithValue("@DAHIL_TUTAR", toplamDahilTutar)
                                cmdFis.Parameters.AddWithValue("@TOPLAM_OTV", toplamOtv)
                                cmdFis.Parameters.AddWithValue("@KDV_MATRAHI", kdvMatrahi)
                                cmdFis.Parameters.AddWithValue("@KDV", toplamKdv)
                                cmdFis.Parameters.AddWithValue("@SON_ALIS", belgeSonAlis)
                                cmdFis.Parameters.AddWithValue("@YEREL_KARSI", yerelKarsi)
                                cmdFis.Parameters.AddWithValue("@YEREL_FIYAT", yerelFiyat)
                                ' Only the main row, found by the id stored in stage 1, is
                                ' updated. Its TOPLAM_TEVKIF is left as inserted until the
                                ' withholding recalculation near the end.
                                cmdFis.Parameters.AddWithValue("@ID", receteDetayId(receteId))
                                cmdFis.ExecuteNonQuery()
                            End Using

                            ' Ana urunun son fiyat / maliyet bilgisini guncelle
                            Dim birimMatrah As Decimal = kdvMatrahi / anaMiktar
                            ' SON_FIYAT_GUNCELLE gets values per base unit: the unit tax base
                            ' (TUTAR plus OTV, per document unit) divided by carpan, and for
                            ' @SON_DOVIZ_FIYAT also by the rate. Example: base 17 over 4 units,
                            ' carpan 2, rate 1 gives 4.25 / 2 = 2.125 for both.
                            Using cmdSon As New SqlCommand("EXEC SON_FIYAT_GUNCELLE @ID=@STOK, @SON_DOVIZ_FIYAT=@SDF, @SON_DOVIZ=@SD, @SON_KUR=@SK, @MALIYET=@M, @TARIH=@T", conn, tran)
                                cmdSon.Parameters.AddWithValue("@STOK", anaUrun.STOK)
                                cmdSon.Parameters.AddWithValue("@SDF", (birimMatrah / anaKur) / anaCarpan)
                                cmdSon.Parameters.AddWithValue("@SD", anaUrun.DOVIZ_AD)
                                cmdSon.Parameters.AddWithValue("@SK", anaKur)
                                cmdSon.Parameters.AddWithValue("@M", birimMatrah / anaCarpan)
                                cmdSon.Parameters.AddWithValue("@T", tarihStr)
                                cmdSon.ExecuteNonQuery()
                            End Using
                        End If
                    Else
                        ' Maliyet blogu: maliyet, ciktilara maliyet oranlarina gore dagitilir
                        If toplamMaliyet > 0 Then
                            ' Each output row not priced by hand gets total × ratio as TUTAR, and
                            ' that amount over quantity and rate as FIYAT. Example: total 100,
                            ' ratio 0.25, MIKTAR_FIS 5, KUR 1 gives TUTAR 25 and FIYAT 5. The
                            ' ratios are not normalised, so shares summing below or above 1 spread
                            ' less or more than the total.
                            Using cmdDagit As New SqlCommand("UPDATE FIS_DETAY SET FIYAT = (@MAL * RECETE_MALIYET_ORANI) / MIKTAR_FIS / KUR, DAHIL_FIYAT = ((@MAL * RECETE_MALIYET_ORANI) / MIKTAR_FIS / KUR) / 100 * (100 + KDV_TOPTAN), TUTAR = @MAL * RECETE_MALIYET_ORANI, DAHIL_TUTAR = (@MAL * RECETE_MALIYET_ORANI) / 100 * (100 + KDV_TOPTAN), TOPLAM_OTV = (@MAL * RECETE_MALIYET_ORANI / 100 * OTV_ORAN) + OTV_TUTAR * MIKTAR_FIS, TOPLAM_KDV_MATRAHI = @MAL * RECETE_MALIYET_ORANI + (@MAL * RECETE_MALIYET_ORANI / 100 * OTV_ORAN) + OTV_TUTAR * MIKTAR_FIS, TOPLAM_KDV = (@MAL * RECETE_MALIYET_ORANI + (@MAL * RECETE_MALIYET_ORANI / 100 * OTV_ORAN) + OTV_TUTAR * MIKTAR_FIS) / 100 * KDV_TOPTAN, HESAPLANAN_FIYAT = (@MAL * RECETE_MALIYET_ORANI) / MIKTAR_FIS / KUR, YEREL_FIYAT = (@MAL * RECETE_MALIYET_ORANI) / MIKTAR_FIS WHERE FIS=@FIS AND RECETE=@RID AND URETILENMI=2 AND MALIYET_ELLE_GIRILDI=0", conn, tran)
                                cmdDagit.Parameters.AddWithValue("@MAL", toplamMaliyet)
                                cmdDagit.Parameters.AddWithValue("@FIS", fisId)
                                cmdDagit.Parameters.AddWithValue("@RID", receteId)
                                cmdDagit.ExecuteNonQuery()
                            End Using
                        End If

                        Dim anaBirimMatrah As Decimal = 0
                        ' The distribution does not touch a type 2 main row, so its per-unit tax
                        ' base is still the stage 1 value. MIKTAR_FIS>0 keeps the division away
                        ' from zero; with no row the value stays 0 and no update runs.
                        Using cmdMatrah As New SqlCommand("SELECT TOPLAM_KDV_MATRAHI / MIKTAR_FIS FROM FIS_DETAY WHERE ID=@ID AND MIKTAR_FIS>0", conn, tran)
                            cmdMatrah.Parameters.AddWithValue("@ID", receteDetayId(receteId))
                            Dim matrahObj = cmdMatrah.ExecuteScalar()
                            If matrahObj IsNot Nothing AndAlso Not IsDBNull(matrahObj) Then
                                anaBirimMatrah = CDec(matrahObj)
                            End If
                        End Using
                        If anaBirimMatrah > 0 Then
                            Using cmdSon As New SqlCommand("EXEC SON_FIYAT_GUNCELLE @ID=@STOK, @SON_DOVIZ_FIYAT=@SDF, @SON_DOVIZ=@SD, @SON_KUR=@SK, @MALIYET=@M, @TARIH=@T", conn, tran)
                                cmdSon.Parameters.AddWithValue("@STOK", anaUrun.STOK)
                                ' Same per-base-unit conversion as for type 1, applied to the main
                                ' row's stage 1 base.
                                cmdSon.Parameters.AddWithValue("@SDF", (anaBirimMatrah / anaKur) / anaCarpan)
                                cmdSon.Parameters.AddWithValue("@SD", anaUrun.DOVIZ_AD)
                                cmdSon.Parameters.AddWithValue("@SK", anaKur)
                                cmdSon.Parameters.AddWithValue("@M", anaBirimMatrah / anaCarpan)
                                cmdSon.Parameters.AddWithValue("@T", tarihStr)
                                cmdSon.ExecuteNonQuery()
                            End Using
                        End If
                    End If

                    LogBilgi("ANA mamul maliyet guncelendi: StokId=" & anaUrun.STOK & " ToplamMaliyet=" & toplamMaliyet)
                End If
            Next

            ' Ciktilarin (URETILENMI=2) son fiyat / maliyet bilgilerini guncelle
            Try
                ' Runs after stage 2, so it sees the distributed output prices. It covers every
                ' URETILENMI 2 row of the document with a positive tax base, and the CASE keeps a
                ' zero quantity from dividing by zero.
                Using cmdCikti As New SqlCommand("SELECT STOK, TOPLAM_KDV_MATRAHI / CASE WHEN MIKTAR_FIS=0 THEN 1 ELSE MIKTAR_FIS END AS MALIYET, KUR, CARPAN, DOVIZ_AD FROM FIS_DETAY WHERE FIS=@FIS AND URETILENMI=2 AND TOPLAM_KDV_MATRAHI>0", conn, tran)
                    cmdCikti.Parameters.AddWithValue("@FIS", fisId)
                    Using drCikti As SqlDataReader = cmdCikti.ExecuteReader()
                        ' Rows are buffered and the reader is closed before SON_FIYAT_GUNCELLE
                        ' runs, because the connection holds only one open reader unless multiple
                        ' active result sets are enabled.
                        Dim ciktilar As New List(Of Object())()
                        While drCikti.Read()
                            Dim ciktiStok As Long = If(Not IsDBNull(drCikti("STOK")), CLng(drCikti("STOK")), 0L)
                            Dim ciktiMaliyet As Decimal = If(Not IsDBNull(drCikti("MALIYET")), CDec(drCikti("MALIYET")), 0D)
                            Dim ciktiKur As Decimal = If(Not IsDBNull(drCikti("KUR")), CDec(drCikti("KUR")), 1D)
                            Dim ciktiCarpan As Decimal = If(Not IsDBNull(drCikti("CARPAN")), CDec(drCikti("CARPAN")), 1D)
                            Dim ciktiDovizAd As Long = If(Not IsDBNull(drCikti("DOVIZ_AD")), CLng(drCikti("DOVIZ_AD")), 1L)
                            ciktilar.Add(New Object() {ciktiStok, ciktiMaliyet, ciktiKur, ciktiCarpan, ciktiDovizAd})
                        End While
                        drCikti.Close()

                        For Each cikti In ciktilar
                            Dim cStok As Long = CLng(cikti(0))
                            Dim cMaliyet As Decimal = CDec(cikti(1))
                            Dim cKur As Decimal = CDec(cikti(2))
                            Dim cCarpan As Decimal = CDec(cikti(3))
                            Dim cDovizAd As Long = CLng(cikti(4))
                            ' Guards against stored zeros; DBNull values were already read as 1.
                            If cCarpan = 0 Then cCarpan = 1
                            If cKur = 0 Then cKur = 1
                            Using cmdSon As New SqlCommand("EXEC SON_FIYAT_GUNCELLE @ID=@STOK, @SON_DOVIZ_FIYAT=@SDF, @SON_DOVIZ=@SD, @SON_KUR=@SK, @MALIYET=@M, @TARIH=@T", conn, tran)
                                cmdSon.Parameters.AddWithValue("@STOK", cStok)
                                cmdSon.Parameters.AddWithValue("@SDF", cMaliyet / cCarpan)
                                cmdSon.Parameters.AddWithValue("@SD", cDovizAd)
                                cmdSon.Parameters.AddWithValue("@SK", cKur)
                                cmdSon.Parameters.AddWithValue("@M", (cMaliyet * cKur) / cCarpan)
                                cmdSon.Parameters.AddWithValue("@T", tarihStr)
                                cmdSon.ExecuteNonQuery()
                            End Using
                        Next
                    End Using
                End Using
            Catch exCikti As Exception
                ' A failure in this block is logged and the code goes on with the remaining steps
                ' in the same transaction.
                LogBilgi("SON_FIYAT_GUNCELLE CIKTI HATA: " & exCikti.Message)
            End Try

            ' Masraf stok cinslerinde stok hareketi olmaz
            Using cmdMasraf As New SqlCommand("UPDATE FIS_DETAY SET MIKTAR_GIRIS=0, MIKTAR_CIKIS=0 WHERE FIS=@FIS AND STOK_CINSI IN (4,9)", conn, tran)
                ' FisDetayEkle already writes no movement for kinds 4 and 9 unless URETILENMI is 1
                ' or 2, which it checks first. This update also clears those remaining rows.
                cmdMasraf.Parameters.AddWithValue("@FIS", fisId)
                cmdMasraf.ExecuteNonQuery()
            End Using

            ' The price updates above leave TOPLAM_TEVKIF as FisDetayEkle computed it from the
            ' first price. It is recomputed from each row's final TUTAR and TOPLAM_KDV by the same
            ' rule.
            If ayarlar.CariTevkif Then
                ' Skipped when CariTevkif is False, which matches FisDetayEkle writing 0 in that
                ' case. Example: TUTAR 1000 over a limit of 500, TEVKIF 50, TOPLAM_KDV 200 gives
                ' 200 × 50 / 100 = 100.
                Using cmdTevkif As New SqlCommand("UPDATE FIS_DETAY SET TOPLAM_TEVKIF = CASE WHEN TUTAR >= @LIMIT AND TEVKIF > 0 THEN TOPLAM_KDV * TEVKIF / 100 ELSE 0 END WHERE FIS=@FIS", conn, tran)
                    cmdTevkif.Parameters.AddWithValue("@LIMIT", ayarlar.TevkifAltLimit)
                    cmdTevkif.Parameters.AddWithValue("@FIS", fisId)
                    cmdTevkif.ExecuteNonQuery()
                End Using
            End If

            ' Fis recete kayitlari
            For Each recete In receteler
                Dim fisReceteId As Long = SequensVer("FIS_RECETE", pcId, conn, tran)
                ' Written for every entry, including recipes skipped in stage 1. Decimals use the
                ' invariant culture, so the hand-built JSON always has a dot separator, as in
                ' {"ReceteId":7,"Miktar":2.5,"HedefMiktar":2.5,"Lokasyon":3,"ReceteTipi":1}.
                Dim receteInfo As String = "{""ReceteId"":" & recete.ReceteId & ",""Miktar"":" & recete.Miktar.ToString(CultureInfo.InvariantCulture) & ",""HedefMiktar"":" & recete.HedefMiktar.ToString(CultureInfo.InvariantCulture) & ",""Lokasyon"":" & recete.Lokasyon & ",""ReceteTipi"":" & recete.AnaUrun.RECETE_TIPI & "}"
                Using cmdRecete As New SqlCommand("INSERT INTO FIS_RECETE (ID, FIS, RECETE, RECETE_URETIM_SUREC, RECETE_INFO) VALUES (@ID, @FIS, @RECETE, 0, @INFO)", conn, tran)
                    cmdRecete.Parameters.AddWithValue("@ID", fisReceteId)
                    cmdRecete.Parameters.AddWithValue("@FIS", fisId)
                    cmdRecete.Parameters.AddWithValue("@RECETE", recete.ReceteId)
                    cmdRecete.Parameters.AddWithValue("@INFO", receteInfo)
                    cmdRecete.ExecuteNonQuery()
                End Using
            Next

            ' Masraf tutarlari icin finans kaydi
            If masrafTutar.Count > 0 Then
                ' Created only when some cost item was collected. If no FINANS id comes back, the
                ' finance records are skipped and the document still commits.
                Dim finansId As Long = SequensVer("FINANS", pcId, conn, tran)
                If finansId > 0 Then
                    Using cmdFinans As New SqlCommand("INSERT INTO FINANS (ID, PROJE, LOKASYON, KASA_AD, BELGENO, TARIH, FIS) VALUES (@ID, @PROJE, @LOK, 0, @BELGENO, @TARIH, @FIS)", conn, tran)
                        cmdFinans.Parameters.AddWithValue("@ID", finansId)
                        cmdFinans.Parameters.AddWithValue("@PROJE", proje)
                        cmdFinans.Parameters.AddWithValue("@LOK", lokasyon)
                        cmdFinans.Parameters.AddWithValue("@BELGENO", "POS-" & satisFisId.ToString() & "-" & fisId.ToString())
                        cmdFinans.Parameters.AddWithValue("@TARIH", tarihStr)
                        cmdFinans.Parameters.AddWithValue("@FIS", fisId)
                        cmdFinans.ExecuteNonQuery()
                    End Using

                    ' One detail per cost stock, with the stock id as debtor card and the FIS id
                    ' as creditor card. It holds the summed VAT-inclusive amount in the default
                    ' currency at rate 1, and a detail whose id comes back 0 is left out.
                    For Each masraf As KeyValuePair(Of Long, Decimal) In masrafTutar
                        Dim finansDetayId As Long = SequensVer("FINANS_DETAY", pcId, conn, tran)
                        If finansDetayId > 0 Then
                            Using cmdFinansDetay As New SqlCommand("INSERT INTO FINANS_DETAY (ID, FINANS, DOVIZ_AD, KUR, KART_BORCLU, KART_ALACAKLI, FINANS_ISLEM_TURU, TUTAR, SECIM, FIS, VADE_TARIHI) VALUES (@ID, @FINANS, @DOVIZ, 1, @BORCLU, @ALACAKLI, 56, @TUTAR, 0, @FIS, @TARIH)", conn, tran)
                                cmdFinansDetay.Parameters.AddWithValue("@ID", finansDetayId)
                                cmdFinansDetay.Parameters.AddWithValue("@FINANS", finansId)
                                cmdFinansDetay.Parameters.AddWithValue("@DOVIZ", ayarlar.VarsayilanDovizAdId)
                                cmdFinansDetay.Parameters.AddWithValue("@BORCLU", masraf.Key)
                                cmdFinansDetay.Parameters.AddWithValue("@ALACAKLI", fisId)
                                cmdFinansDetay.Parameters.AddWithValue("@TUTAR", masraf.Value)
                                cmdFinansDetay.Parameters.AddWithValue("@FIS", fisId)
                                cmdFinansDetay.Parameters.AddWithValue("@TARIH", tarihStr)
                                cmdFinansDetay.ExecuteNonQuery()
                            End Using
                        End If
                    Next
                End If
            End If

            Using cmdSatir As New SqlCommand("EXEC FIS_DETAY_BELGE_DETAY_SATIR_ID_UPDATE @FIS=" & fisId, conn, tran)
                ' Runs once every row of the document is in place, with twice the default command
                ' timeout of 30 seconds.
                cmdSatir.CommandTimeout = 60
                cmdSatir.ExecuteNonQuery()
            End Using

            ' Nothing written by this method persists until here: the header, rows, last-price
            ' updates, recipe and finance records all commit together.
            tran.Commit()
            LogBilgi("COMMIT OK - FisId:" & fisId & " ReceteSayisi:" & receteler.Count)

        Catch ex As Exception
            LogBilgi("UretimFisiOlustur HATA: " & ex.Message & " | " & ex.StackTrace)
            Try
                ' Rollback may itself throw, for example when the server has already ended the
                ' transaction. That error is ignored so the original exception is what gets
                ' rethrown to the caller's per-line handler.
                tran.Rollback()
            Catch
            End Try
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Inserts one FIS_DETAY row and derives its amounts. Example: quantity 3, price 10, KDV 20,
    ''' rate 1 and no OTV give an inclusive price of 12, TUTAR 30, an inclusive amount of 36, a tax
    ''' base of 30 and VAT of 6. The later UPDATE statements in UretimFisiOlustur repeat these
    ''' formulas when they reprice rows.
    ''' </summary>
    Private Shared Sub FisDetayEkle(conn As SqlConnection, tran As SqlTransaction, detayId As Long, fisId As Long, stokId As Long, stokBirim As Long, dovizAd As Long, lokasyon As Long, miktar As Decimal, carpan As Decimal, uretilenMi As Integer, satirNo As Integer, tarih As String, barkod As String, koliBarkodu As String, fiyat As Decimal, kdvToptan As Decimal, stokCinsi As Long, kod As String, personel As Long, belgeSonAlisFiyat As Decimal, yerelKarsiFiyat As Decimal, receteId As Long, receteMaliyetOrani As Decimal, hkMiktarFis As String, kab As Integer, otvOran As Decimal, otvTutar As Decimal, tevkif As Decimal, maliyetElleGirildi As Boolean, fire As Decimal, kur As Decimal, tevkifAltLimit As Decimal, cariTevkif As Boolean)
        ' Stok giris / cikis miktarlari
        Dim miktarGiris As Decimal = 0D
        Dim miktarCikis As Decimal = 0D
        ' URETILENMI 1 or 2 is checked first, so even kinds 4 and 9 get an entry then. Other rows
        ' of kinds 4 and 9 move nothing, and every remaining row is an exit. Quantities are in
        ' base units: carpan 6 and quantity -2 give 12.
        If uretilenMi = 1 OrElse uretilenMi = 2 Then
            miktarGiris = carpan * Math.Abs(miktar)
            miktarCikis = 0D
        ElseIf stokCinsi = 4 OrElse stokCinsi = 9 Then
            miktarGiris = 0D
            miktarCikis = 0D
        Else
            miktarGiris = 0D
            miktarCikis = carpan * Math.Abs(miktar)
        End If

        Dim dahilFiyat As Decimal = (fiyat / 100) * (100 + kdvToptan)
        Dim tutar As Decimal = (miktar * fiyat) * kur
        Dim dahilTutar As Decimal = (miktar * dahilFiyat) * kur
        ' OTV combines a rate on TUTAR with a fixed amount per unit. TUTAR 30, rate 10, fixed 1
        ' and quantity 3 give 3 + 3 = 6, so the VAT base becomes 36.
        Dim toplamOtv As Decimal = (tutar / 100) * otvOran + otvTutar * miktar
        Dim kdvMatrahi As Decimal = tutar + toplamOtv
        Dim toplamKdv As Decimal = (kdvMatrahi / 100) * kdvToptan
        Dim toplamTevkif As Decimal = 0D
        ' Withholding needs TUTAR at or above the limit, a positive TEVKIF and the customer flag.
        ' Example: VAT 6 with TEVKIF 50 gives 3.
        If tutar >= tevkifAltLimit AndAlso tevkif > 0 Then
            If cariTevkif Then
                toplamTevkif = toplamKdv * (tevkif / 100)
            End If
        End If

        ' The literal FIS_TURU matches the one in the FIS header. ISKONTO, the discount totals,
        ' BAGLI_SATIR and ISLENDI are written as empty or zero.
        Dim sql As String = "INSERT INTO FIS_DETAY (ID, FIS, LOKASYON, STOK, STOK_CINSI, STOK_BIRIM, BARKOD, KOLI_BARKODU, DOVIZ_AD, CARPAN, KAB, MIKTAR_FIS, MIKTAR_BEDELSIZ, MIKTAR_GIRIS, MIKTAR_CIKIS, FIYAT, DAHIL_FIYAT, TUTAR, DAHIL_TUTAR, ISKONTO, ISKONTO_HESAP, OTV_ORAN, OTV_TUTAR, KDV_TOPTAN, TEVKIF, KUR, PUAN, FIYAT_FARKI, FK_PERSONEL, SATIR, BAGLI_SATIR, YEREL_KARSI_FIYAT, BELGE_TARIHINDEKI_SON_ALIS_FIYATI, HK_MIKTAR_FIS, URETILENMI, TOPLAM_SATIR_ISKONTOSU, TOPLAM_FIS_ISKONTOSU, TOPLAM_OTV, TOPLAM_KDV_MATRAHI, TOPLAM_KDV, TOPLAM_TEVKIF, HESAPLANAN_FIYAT, FIS_DETAY_SATIR_TURU, LISTE_FIYATI, RECETE_MALIYET_ORANI, RECETE, YEREL_FIYAT, FIS_TARIHI, ISLENDI, KOD, FIS_TURU, FIRE, MALIYET_ELLE_GIRILDI, URETIM_TARIHI) VALUES (@ID, @FIS, @LOKASYON, @STOK, @STOK_CINSI, @STOK_BIRIM, @BARKOD, @KOLI_BARKODU, @DOVIZ_AD, @CARPAN, @KAB, @MIKTAR, 0, @MIKTAR_GIRIS, @MIKTAR_CIKIS, @FIYAT, @DAHIL_FIYAT, @TUTAR, @DAHIL_TUTAR, '', 0, @OTV_ORAN, @OTV_TUTAR, @KDV_TOPTAN, @TEVKIF, @KUR, 0, 0, @PERSONEL, @SATIR, 0, @YEREL_KARSI_FIYAT, @SON_ALIS, @HK_MIKTAR_FIS, @URETILENMI, 0, 0, @TOPLAM_OTV, @KDV_MATRAHI, @KDV, @TOPLAM_TEVKIF, @HESAPLANAN_FIYAT, 0, 0, @RECETE_MALIYET_ORANI, @RECETE, @YEREL_FIYAT, @TARIH, 0, @KOD, 24, @FIRE, @MALIYET_ELLE_GIRILDI, @URETIM_TARIHI)"
        Using cmd As New SqlCommand(sql, conn, tran)
            cmd.Parameters.AddWithValue("@ID", detayId)
            cmd.Parameters.AddWithValue("@FIS", fisId)
            cmd.Parameters.AddWithValue("@LOKASYON", lokasyon)
            cmd.Parameters.AddWithValue("@STOK", stokId)
            cmd.Parameters.AddWithValue("@STOK_CINSI", stokCinsi)
            cmd.Parameters.AddWithValue("@STOK_BIRIM", stokBirim)
            cmd.Parameters.AddWithValue("@BARKOD", If(barkod, ""))
            cmd.Parameters.AddWithValue("@KOLI_BARKODU", If(koliBarkodu, ""))
            cmd.Parameters.AddWithValue("@DOVIZ_AD", dovizAd)
            cmd.Parameters.AddWithValue("@CARPAN", carpan)
            cmd.Parameters.AddWithValue("@KAB", kab)
            cmd.Parameters.AddWithValue("@MIKTAR", miktar)
            cmd.Parameters.AddWithValue("@MIKTAR_GIRIS", miktarGiris)
            cmd.Parameters.AddWithValue("@MIKTAR_CIKIS", miktarCikis)
            cmd.Parameters.AddWithValue("@FIYAT", fiyat)
            cmd.Parameters.AddWithValue("@DAHIL_FIYAT", dahilFiyat)
            cmd.Parameters.AddWithValue("@TUTAR", tutar)
            cmd.Parameters.AddWithValue("@DAHIL_TUTAR", dahilTutar)
            cmd.Parameters.AddWithValue("@OTV_ORAN", otvOran)
            cmd.Parameters.AddWithValue("@OTV_TUTAR", otvTutar)
            cmd.Parameters.AddWithValue("@KDV_TOPTAN", kdvToptan)
            cmd.Parameters.AddWithValue("@TEVKIF", tevkif)
            cmd.Parameters.AddWithValue("@KUR", kur)
            cmd.Parameters.AddWithValue("@PERSONEL", personel)
            cmd.Parameters.AddWithValue("@SATIR", satirNo)
            cmd.Parameters.AddWithValue("@YEREL_KARSI_FIYAT", yerelKarsiFiyat)
            cmd.Parameters.AddWithValue("@SON_ALIS", belgeSonAlisFiyat)
            cmd.Parameters.AddWithValue("@HK_MIKTAR_FIS", If(hkMiktarFis, ""))
            cmd.Parameters.AddWithValue("@URETILENMI", uretilenMi)
            cmd.Parameters.AddWithValue("@TOPLAM_OTV", toplamOtv)
            cmd.Parameters.AddWithValue("@KDV_MATRAHI", kdvMatrahi)
            cmd.Parameters.AddWithValue("@KDV", toplamKdv)
            cmd.Parameters.AddWithValue("@TOPLAM_TEVKIF", toplamTevkif)
            ' HESAPLANAN_FIYAT starts equal to FIYAT and YEREL_FIYAT is price times rate. Every
            ' later UPDATE keeps both in step with the new FIYAT.
            cmd.Parameters.AddWithValue("@HESAPLANAN_FIYAT", fiyat)
            cmd.Parameters.AddWithValue("@RECETE_MALIYET_ORANI", receteMaliyetOrani)
            cmd.Parameters.AddWithValue("@RECETE", receteId)
            cmd.Parameters.AddWithValue("@YEREL_FIYAT", fiyat * kur)
            cmd.Parameters.AddWithValue("@TARIH", tarih)
            cmd.Parameters.AddWithValue("@KOD", If(kod, ""))
            cmd.Parameters.AddWithValue("@FIRE", fire)
            cmd.Parameters.AddWithValue("@MALIYET_ELLE_GIRILDI", maliyetElleGirildi)
            ' Unlike the date fields, which take the shared timestamp string, URETIM_TARIHI takes
            ' the clock at insert, so rows of one document can differ slightly.
            cmd.Parameters.AddWithValue("@URETIM_TARIHI", DateTime.Now)
            cmd.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Returns the next id for the named table from SEQUENS_VER, within the caller's transaction. A
    ''' missing or NULL result gives 0.
    ''' </summary>
    Private Shared Function SequensVer(tabloAd As String, pcId As Long, conn As SqlConnection, tran As SqlTransaction) As Long
        Using cmd As New SqlCommand("EXEC SEQUENS_VER @TABLO=@T,@KOD_PC=@PC", conn, tran)
            cmd.Parameters.AddWithValue("@T", tabloAd)
            cmd.Parameters.AddWithValue("@PC", pcId)
            cmd.CommandTimeout = 30
            Dim sonuc = cmd.ExecuteScalar()
            If sonuc IsNot Nothing AndAlso Not IsDBNull(sonuc) Then
                Return CLng(sonuc)
            End If
        End Using
        Return 0
    End Function

#End Region

#Region "Log"

    ''' <summary>
    ''' Appends the full exception text, stack trace included, to log/uretim_hata.log under the
    ''' application base directory, creating the folder when needed. Any failure while logging is
    ''' swallowed, so it never replaces the error being logged.
    ''' </summary>
    Private Shared Sub LogYaz(ex As Exception)
        Try
            Dim klasor As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log")
            If Not Directory.Exists(klasor) Then
                Directory.CreateDirectory(klasor)
            End If
            File.AppendAllText(Path.Combine(klasor, "uretim_hata.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | HATA | " & ex.ToString() & Environment.NewLine)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Same file and format as LogYaz, with an INFO tag. Every step above logs through here, so the
    ''' file grows with each call and this class never trims it.
    ''' </summary>
    Private Shared Sub LogBilgi(mesaj As String)
        Try
            Dim klasor As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log")
            If Not Directory.Exists(klasor) Then
                Directory.CreateDirectory(klasor)
            End If
            File.AppendAllText(Path.Combine(klasor, "uretim_hata.log"), DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " | INFO | " & mesaj & Environment.NewLine)
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Settings for one production document, filled by AyarlarOku. The initial values equal the
    ''' query's NULL defaults, so they apply whenever FIRMASABITLERI has no row or a read fails.
    ''' CariTevkif is the exception: it comes from the CARI row, not the settings table.
    ''' </summary>
    Private Class UretimAyarlar
        ''' <summary>
        ''' A value of 2 selects last-purchase pricing, like the flag below; any other value leaves
        ''' FIFO for stock not priced otherwise.
        ''' </summary>
        Public StokMaliyetTurleri As Long = 0
        Public UretimdeSonAlisFiyatiniMaliyetOlarakKullan As Boolean = False
        Public UretimdeLokasyonAnaReceteden As Boolean = False
        ''' <summary>
        ''' Currency of the header and of every sub row; KurVer returns 1 for it.
        ''' </summary>
        Public VarsayilanDovizAdId As Long = 1
        ''' <summary>
        ''' Picks the DOVIZ_KUR_SON column in KurVer; AyarlarOku maps a stored 0 to 2.
        ''' </summary>
        Public DovizKurSecimiId As Long = 2
        ''' <summary>
        ''' Fallback price list for cost items when the location has none or its list yields no
        ''' positive price.
        ''' </summary>
        Public StokFiyatAdVarsayilan As Long = 0
        ''' <summary>
        ''' Compared with each row's TUTAR; rows below it get no withholding.
        ''' </summary>
        Public TevkifAltLimit As Decimal = 0D
        Public CariTevkif As Boolean = False
    End Class

End Class
