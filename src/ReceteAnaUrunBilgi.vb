''' <summary>
''' Holds main-product values as public fields without checks; ReceteBilgi reaches it through
''' AnaUrun, and its string fields begin as Nothing.
''' </summary>
Public Class ReceteAnaUrunBilgi
    Public ID As Long
    Public RECETE_TIPI As Integer
    Public STOK As Long
    Public DOVIZ_AD As Long
    Public MIKTAR As Decimal
    Public STOK_BIRIM As Long
    Public CARPAN As Decimal
    Public BARKOD As String
    Public GIRIS_CIKIS_URETIM_LOKASYONUNDAN As Boolean
    Public HK_MIKTAR_FIS As String
    Public MALIYETLER_ELLE_GIRILIR As Boolean
End Class
