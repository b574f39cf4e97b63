''' <summary>
''' Entity for table imported_discount, keyed on id. Article and customer are referenced by number
''' strings, and both dec_price and dec_discount may be Nothing.
''' </summary>
Public Class imported_discount

    Public Property id As Integer
    Public Property str_article_no As String
    Public Property str_customer_no As String
    Public Property dec_price As Nullable(Of Decimal)
    Public Property dec_discount As Nullable(Of Decimal)
    Public Property int_company As Nullable(Of Integer)
    Public Property int_nodelete As Nullable(Of Integer)

End Class
