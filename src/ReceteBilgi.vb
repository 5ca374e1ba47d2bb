''' <summary>
''' Groups the values of one ReceteBilgi; AnaUrun stays Nothing until assigned.
''' </summary>
Public Class ReceteBilgi
    Public ReceteId As Long
    Public Lokasyon As Long
    Public Miktar As Decimal
    Public HedefMiktar As Decimal
    Public AltRecete As Boolean
    Public AnaUrun As ReceteAnaUrunBilgi
End Class
