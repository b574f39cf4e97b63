''' <summary>
''' Entity for table imported_customer, keyed on id, carrying the customer number, invoice address
''' and contact columns as strings. int_inactive, int_buildservice and int_manualexport are
''' nullable, so a NULL reads as Nothing and an equality test against 0 skips it. str_pricelist is
''' plain text with no navigation property, so any related pricelist has to be joined by hand.
''' </summary>
Public Class imported_customer

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_no As String
    Public Property str_corporateno As String
    Public Property str_assigner As String
    Public Property str_invoice_address1 As String
    Public Property str_invoice_address2 As String
    Public Property str_invoice_postcode As String
    Public Property str_invoice_city As String
    Public Property str_invoice_phone As String
    Public Property str_pricelist As String
    Public Property str_invoice_mobile As String
    Public Property str_invoice_fax As String
    Public Property str_invoice_email As String
    Public Property int_buildservice As Nullable(Of Integer)
    Public Property str_paycond As String
    Public Property str_vatno As String
    Public Property int_inactive As Nullable(Of Integer)
    Public Property str_customer_category As String
    Public Property str_bookkeeping_template As String
    Public Property int_manualexport As Nullable(Of Integer)

End Class
