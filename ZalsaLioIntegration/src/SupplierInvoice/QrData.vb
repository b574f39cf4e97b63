' Abstract base that keeps a raw QR string and makes subclasses turn a string into a new QrData.
Namespace SupplierInvoice
Public MustInherit Class QrData

    Property QrString As String

    Public MustOverride Function Parse(qrString As String) As QrData

End Class
End Namespace
