' Carries one imported invoice file as raw bytes, with the company and document number it belongs
' to, both optional.
Imports ZalsaLio.Core.Services.ImportedInvoiceFile

Public Class Fortnox3ImportedInvoiceFileModel
    Implements IImportedInvoiceFileModel
    Public Property CompanyId As Integer? Implements IImportedInvoiceFileModel.CompanyId
    Public Property DocumentNumber As Integer? Implements IImportedInvoiceFileModel.DocumentNumber
    Public Property Invoice As Byte() Implements IImportedInvoiceFileModel.Invoice
End Class
