' Groups an imported_supplier with five string identifiers, BGiro through Telefon2, each starting
' as an empty string.
Imports ZalsaLio.Data

Namespace SupplierInvoice
Public Class ProposedSupplierInputArgs

    Property supplier As imported_supplier

    Property BGiro As String = ""
    Property PGiro As String = ""
    Property Orgnr As String = ""
    Property Telefon As String = ""
    Property Telefon2 As String = ""

End Class
End Namespace
