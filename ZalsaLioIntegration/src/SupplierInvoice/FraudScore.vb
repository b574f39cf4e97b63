' Pairs an integer score with a log list that starts as Nothing.
Namespace SupplierInvoice
Public Class FraudScore

    Property Val As Integer
    Property FraudLogList As List(Of String)

End Class
End Namespace
