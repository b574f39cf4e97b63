''' <summary>
''' Entity for table imported_supplierinvoice, keyed on id. time_supplierinvoicedate is a string, so
''' EF does no date conversion on it. dec_sum, dec_total and dec_invoice_total are three separate
''' nullable decimals, and any of them may read as Nothing.
''' </summary>
Public Class imported_supplierinvoice

    Public Property id As Integer
    Public Property int_project0 As Nullable(Of Integer)
    Public Property int_project1 As Nullable(Of Integer)
    Public Property int_project2 As Nullable(Of Integer)
    Public Property int_documentno As Nullable(Of Integer)
    Public Property int_company As Nullable(Of Integer)
    Public Property time_supplierinvoicedate As String
    Public Property str_suppliername As String
    Public Property str_supplierinvoicetype As String
    Public Property dec_sum As Nullable(Of Decimal)
    Public Property str_supplierinvoiceno As String
    Public Property int_nodelete As Nullable(Of Integer)
    Public Property dec_total As Nullable(Of Decimal)
    Public Property dec_invoice_total As Nullable(Of Decimal)
    Public Property str_project As String

End Class
