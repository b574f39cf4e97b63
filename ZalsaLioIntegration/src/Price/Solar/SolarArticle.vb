Namespace Price.Solar
''' <summary>
''' Inherits everything from SupplierArticle; its two constructors only forward their argument.
''' </summary>
Public Class SolarArticle
    Inherits SupplierArticle

    Public Sub New(article As Eio.Article)
        MyBase.New(article)
    End Sub

    Public Sub New(line As String)
        MyBase.New(line)
    End Sub
End Class
End Namespace
