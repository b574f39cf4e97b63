' Holds a string list and a string dictionary, both starting empty.
Namespace SupplierInvoice
Public Class DomainData
    Property domainData As List(Of String) = New List(Of String)
    Property domainDataDict As Dictionary(Of String, String) = New Dictionary(Of String, String)
End Class
End Namespace
