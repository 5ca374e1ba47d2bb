''' <summary>
''' Holds one ReceteAltUrunBilgi row as public mutable fields with no logic or checks; BARKOD and
''' HK_MIKTAR_FIS start as Nothing, unlike Barkod in FisDetayBilgi, and the rest start at zero or
''' False.
''' </summary>
Public Class ReceteAltUrunBilgi
    Public RECETE_MIKTAR_TURU As Integer
    Public LOKASYON As Long
    Public RECETE_GIRDI_CIKTI As Integer
    Public STOK As Long
    Public MIKTAR As Decimal
    Public FIRE As Decimal
    Public STOK_BIRIM As Long
    Public BARKOD As String
    Public CARPAN As Decimal
    Public MALIYET_ORANI As Decimal
    Public KAB As Integer
    Public HK_MIKTAR_FIS As String
    Public FIYAT As Decimal
    Public MALIYET_ELLE_GIRILDI As Boolean
End Class
