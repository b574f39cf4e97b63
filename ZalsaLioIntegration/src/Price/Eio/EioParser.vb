Imports System.IO
Imports System.Text
Namespace Price.Eio
''' <summary>
''' Reads an EIO article price file. The tree holds no description of the EIO layout; this
''' reads the fixed-width 81-character article record that ZalsaLioExternalSyncEdi's Elkedjan (an EIO vendor)
''' parser reads: article number 0-8, name 8-38, discount code 38-42, unit 42-45, gross price
''' in hundredths 51-59, EAN 67-80. Lines of another length are header/trailer posts.
''' </summary>
Public Class EioParser
    Private Const RecordLength As Integer = 81
    Private ReadOnly _path As String

    Public Sub New(path As String)
        _path = path
    End Sub

    ''' <summary>
    ''' True when the first line after the header is an article record without separators.
    ''' </summary>
    Public Shared Function IsEioFile(path As String) As Boolean
        Dim line = File.ReadLines(path, Encoding.Default).Skip(1).FirstOrDefault(Function(l) l.Trim() <> "")
        Return line IsNot Nothing AndAlso line.Length = RecordLength AndAlso Not line.Contains(";")
    End Function

    Public Function Parse() As List(Of EioPost)
        Return File.ReadAllLines(_path, Encoding.Default).Select(Function(l) New EioPost With {
            .Posttype = If(l.Length = RecordLength, FileSectionTypes.Article, FileSectionTypes.Header), .Line = l}).ToList()
    End Function

    ''' <summary>
    ''' The vendor does not change the layout read here.
    ''' </summary>
    Public Iterator Function GetArticleItterator(vendor As VendorCode) As IEnumerable(Of Article)
        For Each post In Parse().Where(Function(p) p.Posttype = FileSectionTypes.Article)
            Yield New Article(post.Line)
        Next
    End Function
End Class

Public Enum FileSectionTypes
    Header = 0
    Article = 1
End Enum

Public Class EioPost
    Public Property Posttype As FileSectionTypes
    Public Property Line As String
End Class

Public Class Article
    Public Property ArticleNo As String
    Public Property Name As String
    Public Property DiscountCode As String
    Public Property Unit As String
    Public Property Price As Double
    Public Property Ean As String

    Public Sub New(line As String)
        ArticleNo = line.Substring(0, 8).Trim()
        Name = line.Substring(8, 30).Trim()
        DiscountCode = line.Substring(38, 4).Trim()
        Unit = line.Substring(42, 3).Trim()
        Dim cents As Long
        Long.TryParse(line.Substring(51, 8).Trim(), cents)
        Price = cents / 100
        Ean = line.Substring(67, 13).Trim()
    End Sub
End Class
End Namespace
