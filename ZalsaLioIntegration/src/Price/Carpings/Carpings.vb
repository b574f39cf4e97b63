Namespace Price.Carpings
''' <summary>
''' One row of Carpings' price file, read as semicolon-separated (the tree does not tell the
''' layout): article number; name; unit; price in hundredths; article group.
''' </summary>
Public Class CarpingsBasePrice
    Public Property ArticleNumber As String
    Public Property ArticleName As String
    Public Property Unit As String
    Public Property Price As Double
    Public Property ArticleGroup As String

    Public Sub New(line As String)
        Dim f = SupplierArticle.Fields(line)
        ArticleNumber = f(0) : ArticleName = f(1) : Unit = f(2) : Price = SupplierArticle.Number(f(3)) : ArticleGroup = f(4)
    End Sub
End Class

''' <summary>
''' One row of Carpings' discount file: article group; article number; group discount in tenths
''' of a percent; article net price in hundredths. A row names a group or an article.
''' </summary>
Public Class CarpingsArticleDiscount
    Public Property ArticleGroup As String
    Public Property ArticleNumber As String
    Public Property Discount As Double
    Public Property NetPrice As Double

    Public Sub New(line As String)
        Dim f = SupplierArticle.Fields(line)
        ArticleGroup = f(0) : ArticleNumber = f(1) : Discount = SupplierArticle.Number(f(2)) : NetPrice = SupplierArticle.Number(f(3))
    End Sub
End Class
End Namespace
