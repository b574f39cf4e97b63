' Declares Trigram in the SupplierInvoice.NER namespace as a public class with no members.
Namespace SupplierInvoice.NER
    Public Class Trigram

    End Class
End Namespace
