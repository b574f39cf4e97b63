Imports System.IO
Imports System.Text
Namespace Price.Solar
''' <summary>
''' Solar's discounts: each line of the discount file is key;percent (header line skipped),
''' where the key is an article number or a material class. An article's own discount wins
''' over its class's; with neither the buy price is the gross price. The layout is not told
''' by the tree.
''' </summary>
Public Class SolarDiscountCalculator
    Private ReadOnly _discounts As New Dictionary(Of String, Double)

    Public Shared Function ParseFile(path As String, encoding As Encoding) As SolarDiscountCalculator
        Dim calculator As New SolarDiscountCalculator()
        For Each line In File.ReadAllLines(path, If(encoding, Encoding.Default)).Skip(1)
            Dim f = SupplierArticle.Fields(line)
            If f(0) <> "" Then calculator._discounts(f(0)) = SupplierArticle.Number(f(1))
        Next
        Return calculator
    End Function

    Public Function GetPriceBuy(artNr As String, materialklass As String, utpris As Double) As Double
        Dim discount As Double
        If Not _discounts.TryGetValue(If(artNr, ""), discount) Then _discounts.TryGetValue(If(materialklass, ""), discount)
        Return utpris * (1 - discount / 100)
    End Function
End Class
End Namespace
