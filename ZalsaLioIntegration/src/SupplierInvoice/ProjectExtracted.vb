' Carries a found flag, a project string and an integer work order.
Namespace SupplierInvoice
Public Class ProjectExtracted

    Property ProjectFound As Boolean
    Property Project As String
    Property Workorder As Integer

End Class
End Namespace
