''' <summary>
''' Entity for table imported_article, keyed on id; a NULL dec_pricebuy reads as Nothing, not zero.
''' </summary>
Public Class imported_article

    Public Property id As Integer
    Public Property str_no As String
    Public Property dec_pricebuy As Nullable(Of Decimal)
    Public Property str_name As String
    Public Property int_company As Nullable(Of Integer)

End Class
