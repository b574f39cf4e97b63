Namespace Price.Onninen
''' <summary>
''' One row of Onninen's price file, read as semicolon-separated (the tree does not tell the
''' layout): article number; name; unit; price; discount group; EAN.
''' </summary>
Public Class OnninenBasePrice
    Public Property ArticleNumber As String
    Public Property Name As String
    Public Property Unit As String
    Public Property Price As Double
    Public Property DiscountGroup As String
    Public Property EanCode As String

    Public Sub New(line As String)
        Dim f = SupplierArticle.Fields(line)
        ArticleNumber = f(0) : Name = f(1) : Unit = f(2) : Price = SupplierArticle.Number(f(3)) : DiscountGroup = f(4) : EanCode = f(5)
    End Sub
End Class

''' <summary>
''' One row of Onninen's discount file: article number; discount group; discount percent. A row
''' names an article or a group (the other field empty).
''' </summary>
Public Class OnninenArticleDiscount
    Public Property ArticleNumber As String
    Public Property DiscountGroup As String
    Public Property Discount As Double

    Public Sub New(line As String)
        Dim f = SupplierArticle.Fields(line)
        ArticleNumber = f(0) : DiscountGroup = f(1) : Discount = SupplierArticle.Number(f(2))
    End Sub

    Public Function CalculateDiscount(price As OnninenBasePrice) As Double
        Return Math.Round(price.Price * (1 - Discount / 100), 2)
    End Function
End Class
End Namespace
