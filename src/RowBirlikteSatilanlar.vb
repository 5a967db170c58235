''' <summary>
''' Holds only auto-implemented properties with no validation or logic, so any consistency between
''' miktar, fiyat, notlarToplam, tutar and the eksik amounts must be kept by whoever fills the row.
''' </summary>
Public Class RowBirlikteSatilanlar

    Public Property id As Integer
    Public Property siparisId As Integer
    Public Property ustId As Integer
    Public Property stokkartbirimbarkodId As Integer
    Public Property barkod As String
    Public Property adi As String
    Public Property miktar As Decimal
    Public Property fiyat As Decimal
    Public Property notlarToplam As Decimal
    Public Property tutar As Decimal
    Public Property eksikMiktar As Decimal
    Public Property eksikTutar As Decimal
    Public Property eklemeZamani As DateTime

End Class
