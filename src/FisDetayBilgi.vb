''' <summary>
''' Holds one line's values as public fields; Barkod starts non-Nothing.
''' </summary>
Public Class FisDetayBilgi
    Public StokId As Long
    Public Miktar As Decimal
    Public Lokasyon As Long
    Public Barkod As String = ""
End Class
