' Declares a class with no members in the SupplierInvoice namespace.
Imports ZalsaLio.Data

Namespace SupplierInvoice
Public Class NamedEntityRecognitionService


End Class

End Namespace
