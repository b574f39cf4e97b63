''' <summary>
''' Entity for table article_imported_link, keyed on id by EF convention; every other column may be
''' NULL and then reads as Nothing.
''' </summary>
Public Class article_imported_link

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_imported_articleno As String
    Public Property int_article As Nullable(Of Integer)
    Public Property str_imported_salaryarticleno As String
    Public Property int_salarytype As Nullable(Of Integer)

End Class
