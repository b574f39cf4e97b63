''' <summary>
''' Entity for table imported_supplierinvoice_payment, keyed on id; the payment date is text and the
''' sum is a nullable decimal.
''' </summary>
Public Class imported_supplierinvoice_payment

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property dec_sum As Nullable(Of Decimal)
    Public Property int_documentno As Nullable(Of Integer)
    Public Property time_payment_date As String
    Public Property int_rownum As Nullable(Of Integer)

End Class
