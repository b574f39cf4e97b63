''' <summary>
''' Entity for table imported_invoice, keyed on id. The invoice date and due date are stored as
''' strings, so EF does no date conversion and any ordering on them is textual; the sums are
''' nullable decimals.
''' </summary>
Public Class imported_invoice

    Public Property id As Integer
    Public Property int_documentno As Nullable(Of Integer)
    Public Property int_company As Nullable(Of Integer)
    Public Property time_invoicedate As String
    Public Property str_customername As String
    Public Property str_invoicetype As String
    Public Property dec_sum As Nullable(Of Decimal)
    Public Property int_project0 As Nullable(Of Integer)
    Public Property int_project1 As Nullable(Of Integer)
    Public Property int_project2 As Nullable(Of Integer)
    Public Property str_due_date As String
    Public Property dec_invoice_total As Nullable(Of Decimal)
    Public Property str_project As String

End Class
