' Names the DetailedVendorLedgerEntries resource and turns its records into supplier invoice
' payments: MapToSupplierinvoicePayment builds a new row, and SetDataOnEntryinDb refreshes only
' the amount and date on a row that already exists.
Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavDetailedVendorLedgerEntries
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavDetailedVendorLedgerEntries
        ''' DESC : Creates a new instance of a NavDetailedVendorLedgerEntries object.
        ''' </summary>
        Public Sub New()

            ResourceName = "DetailedVendorLedgerEntries"

        End Sub

        Public Function MapToSupplierinvoicePayment(ByVal int_company As Integer, ByVal properties As Models.Content) As Data.imported_supplierinvoice_payment

            ' Amount has its dots turned into commas before Double.Parse reads it with the current
            ' culture, so "12.50" gives 12.5 only where comma is the decimal separator.
            Return New Data.imported_supplierinvoice_payment() With {
                .int_company = int_company,
                .dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ",")),
                .int_documentno = properties.Item("Document_No"),
                .time_payment_date = Left(properties.Item("Posting_Date"), 10),
                .int_rownum = properties.Item("Entry_No")
            }

        End Function

        Public Sub SetDataOnEntryinDb(ByVal properties As Models.Content, ByVal importedSupplierInvoicePayment As Data.imported_supplierinvoice_payment)

            importedSupplierInvoicePayment.dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ","))
            ' Left keeps the first ten characters of Posting_Date, dropping any time part.
            importedSupplierInvoicePayment.time_payment_date = Left(properties.Item("Posting_Date"), 10)

        End Sub

    End Class

End Namespace
