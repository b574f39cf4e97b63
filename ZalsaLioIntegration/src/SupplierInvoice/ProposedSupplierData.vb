' Pairs an imported_supplier with an integer confidence that defaults to zero.
Imports ZalsaLio.Data

Namespace SupplierInvoice
Public Class ProposedSupplierData

    Property ProposedSupplierConfidence As Integer = 0
    Property Supplier As imported_supplier

End Class
End Namespace
