' One test's database: the SQL Server stand-in started in-process on a free port with a new file,
' rows inserted with parameterized SQL, the product called through System.Data.SqlClient as the
' sales program calls it, and the rows it wrote read back.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class Ortam
    Implements IDisposable

    Public Shared ReadOnly LogDosyasi As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "log", "uretim_hata.log")
    Private ReadOnly dosya As String = Path.Combine(Path.GetTempPath(), "uretim_" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly sunucu As TdsSunucu
    Private ReadOnly baglanti As String

    ''' <summary>firma: the FIRMASABITLERI row's columns.</summary>
    Public Sub New(Optional firma As Object = Nothing)
        sunucu = New TdsSunucu(dosya)
        baglanti = "Server=127.0.0.1," & sunucu.Baslat(0) & ";Database=URETIM;User Id=sa;Password=x;Pooling=false"
        Ekle("FIRMASABITLERI", If(firma, New With {.ID = 1}))
    End Sub

    ''' <summary>Each object is a row: its property names are the columns.</summary>
    Public Sub Ekle(tablo As String, ParamArray satirlar As Object())
        For Each kayit In satirlar
            Dim kolonlar = kayit.GetType().GetProperties()
            Oku("INSERT INTO " & tablo & " (" & String.Join(",", kolonlar.Select(Function(k) k.Name)) & ") VALUES (" &
                String.Join(",", kolonlar.Select(Function(k) "@" & k.Name)) & ")", kolonlar.Select(Function(k) k.GetValue(kayit)).ToArray())
        Next
    End Sub

    Public Sub Stok(id As Long, Optional kdv As Double = 0, Optional sonAlis As Double = 0, Optional cinsi As Integer = 1)
        Ekle("STOK", New With {.ID = id, .KOD = "S" & id, .STOK_CINSI = cinsi, .KDV_TOPTAN = kdv, .SON_ALIS_FIYAT = sonAlis})
    End Sub

    Public Sub Recete(id As Long, stok As Long, tip As Integer, miktar As Double)
        Ekle("RECETE", New With {.ID = id, .STOK = stok, .AKTIF = 1, .RECETE_TIPI = tip, .DOVIZ_AD = 1, .MIKTAR = miktar})
    End Sub

    ''' <summary>A recipe line; girdiCikti 1 input, 2 output.</summary>
    Public Sub Bilesen(recete As Long, stok As Long, miktar As Double, Optional girdiCikti As Integer = 1, Optional fiyat As Double = 0, Optional turu As Integer = 1, Optional oran As Double = 0)
        Ekle("RECETE_DETAY", New With {.RECETE = recete, .STOK = stok, .MIKTAR = miktar, .RECETE_GIRDI_CIKTI = girdiCikti, .FIYAT = fiyat, .RECETE_MIKTAR_TURU = turu, .MALIYET_ORANI = oran})
    End Sub

    ''' <summary>A stock entry of miktar at fiyat per unit, dated before any production.</summary>
    Public Sub Giris(id As Long, stok As Long, lokasyon As Long, miktar As Double, fiyat As Double, Optional tarih As String = "2026-01-01 00:00:00.000")
        Ekle("FIS_DETAY", New With {.ID = id, .STOK = stok, .LOKASYON = lokasyon, .MIKTAR_GIRIS = miktar, .MIKTAR_CIKIS = 0, .YEREL_FIYAT = fiyat, .CARPAN = 1, .FIS_TARIHI = tarih})
    End Sub

    ''' <summary>One sale of satirlar at location 1; returns what it logged.</summary>
    Public Function Sat(satisFisId As Long, cari As Long, ParamArray satirlar As FisDetayBilgi()) As String
        Dim once = If(File.Exists(LogDosyasi), File.ReadAllText(LogDosyasi).Length, 0)
        UretimIslem.FisSonrasiUretim(satisFisId, satirlar.ToList(), 1, 1, 1, cari, 0, 0, baglanti)
        Return File.ReadAllText(LogDosyasi).Substring(once)
    End Function

    Public Shared Function Satir(stok As Long, miktar As Decimal, Optional lokasyon As Long = 0, Optional barkod As String = "") As FisDetayBilgi
        Return New FisDetayBilgi With {.StokId = stok, .Miktar = miktar, .Lokasyon = lokasyon, .Barkod = barkod}
    End Function

    ''' <summary>Runs sql with its @names, in the order they first appear, bound to degerler; returns its rows.</summary>
    Public Function Oku(sql As String, ParamArray degerler As Object()) As List(Of Dictionary(Of String, Object))
        Dim satirlar As New List(Of Dictionary(Of String, Object))()
        Using c As New SqliteConnection("Data Source=" & dosya), cmd = c.CreateCommand()
            c.Open()
            cmd.CommandText = sql
            Dim adlar = Text.RegularExpressions.Regex.Matches(sql, "@\w+").Select(Function(m) m.Value).Distinct().ToList()
            For i = 0 To degerler.Length - 1
                cmd.Parameters.AddWithValue(adlar(i), degerler(i))
            Next
            Using dr = cmd.ExecuteReader()
                While dr.Read()
                    satirlar.Add(Enumerable.Range(0, dr.FieldCount).ToDictionary(Function(i) dr.GetName(i), Function(i) dr.GetValue(i)))
                End While
            End Using
        End Using
        Return satirlar
    End Function

    ''' <summary>The detail rows of stok, in writing order.</summary>
    Public Function Detay(stok As Long) As List(Of Dictionary(Of String, Object))
        Return Oku("SELECT * FROM FIS_DETAY WHERE STOK = @STOK AND FIS IS NOT NULL ORDER BY ID", stok)
    End Function

    Public Function Kart(stok As Long) As Dictionary(Of String, Object)
        Return Oku("SELECT * FROM STOK WHERE ID = @ID", stok)(0)
    End Function

    Public Shared Sub Yakin(beklenen As Double, deger As Object)
        Assert.Equal(beklenen, CDbl(deger), 6)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sunucu.Durdur()
        File.Delete(dosya)
    End Sub
End Class
