' Plain property holder for one supplier record: an integer id plus nine text properties, each
' declaring a 100-character maximum that only code reading DataAnnotations, such as a validator,
' will enforce.
Imports System.ComponentModel.DataAnnotations

Public Class supplier_fraud_list

    Public Property id As Integer

    <StringLength(100)>
    Public Property str_supplier_name As String

    <StringLength(100)>
    Public Property str_supplier_company_name As String

    <StringLength(100)>
    Public Property str_organisation_number As String

    <StringLength(100)>
    Public Property str_bgiro As String

    <StringLength(100)>
    Public Property str_pgiro As String

    <StringLength(100)>
    Public Property str_zip_city As String

    <StringLength(100)>
    Public Property str_mailing_address As String

    <StringLength(100)>
    Public Property str_telephone As String

    <StringLength(100)>
    Public Property str_fax As String

End Class
