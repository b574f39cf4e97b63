Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Purchase credit memos, stored as imported_supplierinvoice rows with type "K".
    ''' </summary>
    Public Class NavPurchaseCreditMemoHeader
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavPurchaseCreditMemoHeader
        ''' DESC : Creates a new instance of a NavPurchaseCreditMemoHeader object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            Me.ResourceName = "PurchaseCreditMemoHeader"
            Me.MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToSupplierinvoice
        ''' DESC : Maps to an imported_supplierinvoice. 
        ''' </summary>
        ''' <param name="int_company">int_company that are linked with this entity.</param>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <returns>New instance of an imported_supplierinvoice.</returns>
        Public Function MapToSupplierinvoice(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_supplierinvoice

            Dim importedSupplierinvoice As imported_supplierinvoice = Nothing

            Try

                ' Project fields start at zero or empty. Both totals read Amount_Including_VAT.
                ' Vendor_Invoice_No is not mapped here, so str_supplierinvoiceno stays unset.
                importedSupplierinvoice = New imported_supplierinvoice() With {
                    .int_project0 = 0,
                    .int_project1 = 0,
                    .int_project2 = 0,
                    .str_project = "",
                    .int_company = int_company,
                    .str_supplierinvoicetype = "K",
                    .int_documentno = properties.Item("No"),
                    .time_supplierinvoicedate = Left(properties.Item("Document_Date"), 10),
                    .str_suppliername = properties.Item("Buy_from_Vendor_Name"),
                    .dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ",")),
                    .dec_total = Double.Parse(Replace(properties.Item("Amount_Including_VAT"), ".", ",")),
                    .dec_invoice_total = Double.Parse(Replace(properties.Item("Amount_Including_VAT"), ".", ","))
                }

            Catch ex As Exception

                ' Any mapping failure is rethrown with its message and its inner message in the
                ' text, and the original is kept as the inner exception. A failed mapping
                ' therefore never returns Nothing.
                Throw New Exception(String.Format("Error on mapping nav properties to imported_supplierinvoice {0} - {1}", ex.Message, ex.InnerException?.Message), ex)


            End Try

            Return importedSupplierinvoice

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavPurchaseCreditMemoHeader object on the EntityInDb (imported_supplierinvoice).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">Imported_supplierinvoice that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_supplierinvoice)

            ' Project fields and the type are reset on every update, so a project set locally is
            ' overwritten.
            entityInDb.int_project0 = 0
            entityInDb.int_project1 = 0
            entityInDb.int_project2 = 0
            entityInDb.str_project = ""
            entityInDb.str_supplierinvoicetype = "K"

            ' The document number is not rewritten. Dates and amounts follow the same rules as on
            ' create.
            entityInDb.time_supplierinvoicedate = Left(properties.Item("Document_Date"), 10)
            entityInDb.str_suppliername = properties.Item("Buy_from_Vendor_Name")
            entityInDb.dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ","))
            entityInDb.dec_total = Double.Parse(Replace(properties.Item("Amount_Including_VAT"), ".", ","))
            entityInDb.dec_invoice_total = Double.Parse(Replace(properties.Item("Amount_Including_VAT"), ".", ","))

        End Sub

    End Class

End Namespace
