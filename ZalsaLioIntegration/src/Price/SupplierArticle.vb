Namespace Price
''' <summary>
''' One price row of a wholesaler's price file, from an EIO record or from a text line. The tree
''' does not tell the text layout; it is read as semicolon-separated: article number; name;
''' unit; gross price; material class (discount group); EAN. Missing fields are empty.
''' </summary>
Public Class SupplierArticle
    Public Property ArtNr As String
    Public Property Benamning As String
    Public Property Enhet As String
    Public Property Utpris As Double
    Public Property Inpris As Double
    Public Property Materialklass As String
    Public Property Ean As String

    Public Sub New(article As Eio.Article)
        ArtNr = article.ArticleNo : Benamning = article.Name : Enhet = article.Unit
        Utpris = article.Price : Materialklass = article.DiscountCode : Ean = article.Ean
    End Sub

    Public Sub New(line As String)
        Dim f = Fields(line)
        ArtNr = f(0) : Benamning = f(1) : Enhet = f(2) : Utpris = Number(f(3)) : Materialklass = f(4) : Ean = f(5)
    End Sub

    ''' <summary>
    ''' The line's semicolon-separated fields, trimmed and padded with empty ones to at least 8.
    ''' </summary>
    Public Shared Function Fields(line As String) As String()
        Dim f = line.Split(";"c).Select(Function(s) s.Trim()).ToList()
        While f.Count < 8 : f.Add("") : End While
        Return f.ToArray()
    End Function

    ''' <summary>
    ''' A decimal with "," or "." as separator; empty or unreadable text is 0.
    ''' </summary>
    Public Shared Function Number(text As String) As Double
        Dim value As Double
        Double.TryParse(text.Replace(",", "."), Globalization.NumberStyles.Any, Globalization.CultureInfo.InvariantCulture, value)
        Return value
    End Function
End Class
End Namespace
