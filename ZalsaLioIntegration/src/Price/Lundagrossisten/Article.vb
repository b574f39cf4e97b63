Namespace Price.Lundagrossisten
''' <summary>
''' One row of Lundagrossisten's price file; RekylPriceImport splits the line and fills it.
''' </summary>
Public Class Article
    Public Property Rsk As Integer
    Public Property Artikelbenamning As String
    Public Property Mangdpris As Double
    Public Property Nettopris As Double
    Public Property Bruttopris As Double
    Public Property ForpEnh As String
    Public Property Lundanr As String
    Public Property ForpStl As String
End Class
End Namespace
