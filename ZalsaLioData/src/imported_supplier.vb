''' <summary>
''' Entity for table imported_supplier, keyed on id, holding identity, giro, address and contact
''' columns as strings. Its time_created and time_modified are nullable dates, unlike the text date
''' columns of the imported invoice tables, so EF converts them. guid_id is a nullable Guid separate
''' from the id key, and a row without one reads it as Nothing.
''' </summary>
Public Class imported_supplier

    Public Property id As Integer
    Public Property int_company As Nullable(Of Integer)
    Public Property str_organisation_number As String
    Public Property str_bgiro As String
    Public Property str_pgiro As String
    Public Property str_telephone As String
    Public Property str_telephone2 As String
    Public Property str_number As String
    Public Property str_name As String
    Public Property str_our_customer_number As String
    Public Property time_created As Nullable(Of Date)
    Public Property time_modified As Nullable(Of Date)
    Public Property str_mailing_address As String
    Public Property str_zipcode As String
    Public Property str_city As String
    Public Property str_code_of_terms_of_payment As String
    Public Property int_ocr_supplier As Nullable(Of Integer)
    Public Property str_document As String
    Public Property str_mailing_address2 As String
    Public Property str_www As String
    Public Property str_email As String
    Public Property str_preacct As String
    Public Property int_nodelete As Nullable(Of Integer)
    Public Property str_termsofpayment As String
    Public Property int_inactive As Nullable(Of Integer)
    Public Property guid_id As Nullable(Of Guid)

End Class
