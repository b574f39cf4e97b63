''' <summary>
''' Entity for table imported_article_alias, keyed on id. The article and customer numbers are plain
''' strings with no navigation property in this model.
''' </summary>
Public Class imported_article_alias

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_customer_no As String
    Public Property str_article_no As String
    Public Property str_alias As String
    Public Property int_nodelete As Nullable(Of Integer)

End Class
