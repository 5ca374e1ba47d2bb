Public Class StokBilgi
    Public STOK_CINSI As Long 'Bu eğer ürünün hangi kategoriye ait olduğunu gösterir
    Public KDV_TOPTAN As Decimal 'Este tipine göre fatura kalemindeki kdv oranını belirler. (Fatura Kalemi => Kdv Orani)
    Public KOD As String 'Stokun benzersiz kodunu belirler
    Public SON_ALIS_FIYATI As Decimal 'Stok sayfasındaki son alış fiyatını belirler
    Public IC_BARKOD As String 'Stok sayfasından değiştirilememektedir. Öncübarkod olup olmadığını belirtir
    Public BARKOD As String 'Ana Barkod
    Public KOLI_BARKODU As String 'Ürünün koli barkodunu belirler
    Public OTV_ORAN As Decimal 'Stok sayfasında girilen Otv orani
    Public OTV_TUTAR As Decimal 'Stok sayfasında girilen Otv tutarini belirler
    Public TEVKIF As Decimal 'Stok sayfasındaki tevkifat oranını belirler
    Public SERINO_ZORUNLU As Boolean 'Seri numarasının zorunlu olup olmadığını belirler
    Public PARTINO_ZORUNLU As Boolean 'Parti numarasının zorunlu olup olmadığını belirler
    Public CARPAN_SP As Decimal
    Public STOK_BIRIM_SP As Long
    ''' <summary>
    ''' Both currency ids start at 1, the base currency, so a new stock record needs no currency
    ''' set. Declaring the fields below the constructor changes nothing, since it still overrides
    ''' their zero default.
    ''' </summary>
    Public Sub New()
        DOVIZ_AD = 1
        SON_ALIS_DOVIZ_AD = 1
    End Sub
    Public DOVIZ_AD As Long
    Public SON_ALIS_DOVIZ_AD As Long
End Class
