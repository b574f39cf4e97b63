' Declares Pentagram in the SupplierInvoice.NER namespace as a public class with no members.
Namespace SupplierInvoice.NER
    Public Class Pentagram

    End Class
End Namespace
