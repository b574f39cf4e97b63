Imports ZalsaLio.Integration.Infrastructure
Namespace Dynamics.Nav.Actions.Endpoints

''' <summary>
''' Credit memos are stored as invoice type "K" with both amounts negated. For example, an
''' Amount_Including_VAT of 1250.00 is stored as -1250.
''' </summary>
Public Class NavSalesCreditMemoHeader
    Inherits NavEndpointBase
    ''' <summary>
    ''' The page size defaults to 1000 and is stored in MaxItemsPerPage on the base class.
    ''' ResourceName must be set here because NavImporter.GetResources reads it from the endpoint to
    ''' build the request URL.
    ''' </summary>
    Public Sub New(Optional maxItemsPerPage As Integer = 1000)
        ' GetResources puts this name as the path segment after BaseUrl, as in
        ' "{BaseUrl}/SalesCreditMemoHeader?{filters}", so it must match the OData resource name
        ' exactly.
        ResourceName = "SalesCreditMemoHeader"
        Me.MaxItemsPerPage = maxItemsPerPage
    End Sub
    ''' <summary>
    ''' Builds a new row from one feed entry's Content. Company and project values come from the
    ''' caller, not the feed. dec_sum is a separate figure supplied by the caller, while
    ''' dec_invoice_total is read from Amount_Including_VAT.
    ''' </summary>
    Public Function MapToImportedInvoice(int_company As Integer, properties As Models.Content, int_project0 As Integer, int_project1 As Integer, int_project2 As Integer, str_project As String, dec_sum As Decimal) As Data.imported_invoice
        ' CInt throws if "No" is not purely numeric.
        Return New Data.imported_invoice With {
                        .int_company = int_company,
                        .int_documentno = CInt(properties("No")),
                        .str_invoicetype = "K",
                        .time_invoicedate = Left(properties("Document_Date"), 10),
                        .str_customername = properties("Sell_to_Customer_Name"),
                        .dec_sum = Double.Parse(Replace(dec_sum, ".", ",")) * -1,
                        .int_project0 = int_project0,
                        .int_project1 = int_project1,
                        .int_project2 = int_project2,
                        .str_project = str_project,
                        .str_due_date = Left(properties("Due_Date"), 10),
                        .dec_invoice_total = Double.Parse(Replace(properties("Amount_Including_VAT"), ".", ",")) * -1
                                }
    End Function
    ''' <summary>
    ''' Updates leave int_company, int_documentno and the project fields as they are in the
    ''' database.
    ''' </summary>
    Public Sub SetDataOnInvoiceInDb(properties As Models.Content, invoiceInDb As Data.imported_invoice, int_project0 As Integer, int_project1 As Integer, int_project2 As Integer, str_project As String, dec_sum As Decimal)
        ' This method mirrors the field assignments in MapToImportedInvoice. A change to one
        ' should be matched in the other, so new and updated credit memos stay stored alike.
        invoiceInDb.str_invoicetype = "K"
        ' Left keeps at most the first ten characters, which is the date part of an ISO-style
        ' timestamp. A shorter value is kept whole.
        invoiceInDb.time_invoicedate = Left(properties("Document_Date"), 10)
        invoiceInDb.str_customername = properties("Sell_to_Customer_Name")
        ' The Decimal is turned into text, its dots are swapped for commas, and the text is parsed
        ' back as a Double and negated. The result depends on the current culture reading a comma
        ' as the decimal mark.
        invoiceInDb.dec_sum = Double.Parse(Replace(dec_sum, ".", ",")) * -1
        invoiceInDb.str_due_date = Left(properties("Due_Date"), 10)
        ' Double.Parse throws if Amount_Including_VAT is empty or not numeric. The fields assigned
        ' above have already been changed on invoiceInDb by then.
        invoiceInDb.dec_invoice_total = Double.Parse(Replace(properties("Amount_Including_VAT"), ".", ",")) * -1
    End Sub
End Class

''' <summary>
''' Ordinary invoices use type "F" and keep amounts positive. dec_sum is stored exactly as passed.
''' </summary>
Public Class NavSalesInvoiceHeader
    Inherits NavEndpointBase
    Public Sub New(Optional maxItemsPerPage As Integer = 1000)
        ResourceName = "SalesInvoiceHeader"
        Me.MaxItemsPerPage = maxItemsPerPage
    End Sub
    ''' <summary>
    ''' The steps match the credit memo mapping except for the type letter and the sign. CInt on
    ''' "No" throws here too when the document number is not numeric.
    ''' </summary>
    Public Function MapToImportedInvoice(int_company As Integer, properties As Models.Content, int_project0 As Integer, int_project1 As Integer, int_project2 As Integer, str_project As String, dec_sum As Decimal) As Data.imported_invoice
        Return New Data.imported_invoice With {
                        .int_company = int_company,
                        .int_documentno = CInt(properties("No")),
                        .str_invoicetype = "F",
                        .time_invoicedate = Left(properties("Document_Date"), 10),
                        .str_customername = properties("Sell_to_Customer_Name"),
                        .dec_sum = dec_sum,
                        .int_project0 = int_project0,
                        .int_project1 = int_project1,
                        .int_project2 = int_project2,
                        .str_project = str_project,
                        .str_due_date = Left(properties("Due_Date"), 10),
                        .dec_invoice_total = Double.Parse(Replace(properties("Amount_Including_VAT"), ".", ","))
                                }
    End Function
    ''' <summary>
    ''' As with the credit memo update, int_company, int_documentno and the project fields on the
    ''' stored row are kept. Only the type, the dates, the customer name and the two amounts are
    ''' refreshed.
    ''' </summary>
    Public Sub SetDataOnInvoiceInDb(properties As Models.Content, invoiceInDb As Data.imported_invoice, int_project0 As Integer, int_project1 As Integer, int_project2 As Integer, str_project As String, dec_sum As Decimal)
        invoiceInDb.str_invoicetype = "F"
        invoiceInDb.time_invoicedate = Left(properties("Document_Date"), 10)
        invoiceInDb.str_customername = properties("Sell_to_Customer_Name")
        invoiceInDb.dec_sum = dec_sum
        invoiceInDb.str_due_date = Left(properties("Due_Date"), 10)
        ' For example, "1250.00" becomes "1250,00" before Double.Parse, giving 1250 under a
        ' culture that uses the comma as the decimal mark.
        invoiceInDb.dec_invoice_total = Double.Parse(Replace(properties("Amount_Including_VAT"), ".", ","))
    End Sub
End Class

''' <summary>
''' Each price line maps from Template and Code. Prices use the same dot-to-comma parsing as the
''' invoices.
''' </summary>
Public Class NavSalesPriceTemplateLines
    Inherits NavEndpointBase
    Public Sub New(Optional maxItemsPerPage As Integer = 1000)
        ' GetResources requests this resource name for price lines.
        ResourceName = "SalesPriceTemplateLines"
        Me.MaxItemsPerPage = maxItemsPerPage
    End Sub
    ''' <summary>
    ''' Template becomes str_pricelist and Code becomes str_no. The three date fields go through
    ''' ToNullableDate from the Infrastructure namespace.
    ''' </summary>
    Public Function MapToImportedPrice(int_company As Integer, properties As Models.Content) As Data.Models.imported_price
        Return New Data.Models.imported_price With {
                        .int_company = int_company,
                        .str_pricelist = properties("Template"),
                        .str_no = properties("Code"),
                        .dec_price = Double.Parse(Replace(properties("Price"), ".", ",")),
                        .date_end = properties("End_Date").ToNullableDate(),
                        .date_modified = properties("Last_Date_Modified").ToNullableDate(),
                        .date_start = properties("Start_Date").ToNullableDate()
                    }
    End Function
    ''' <summary>
    ''' Template, Code and int_company are not rewritten, so they keep identifying the stored row.
    ''' </summary>
    Public Sub SetDataOnEntityInDb(properties As Models.Content, entityInDb As Data.Models.imported_price)
        ' Price is parsed first. If it is not numeric, the exception comes before any date is
        ' assigned, so the stored dates stay as they were.
        entityInDb.dec_price = Double.Parse(Replace(properties("Price"), ".", ","))
        entityInDb.date_end = properties("End_Date").ToNullableDate()
        entityInDb.date_modified = properties("Last_Date_Modified").ToNullableDate()
        entityInDb.date_start = properties("Start_Date").ToNullableDate()
    End Sub
End Class

''' <summary>
''' Sets only the resource name; MaxItemsPerPage keeps whatever the base class gives it.
''' </summary>
Public Class NavSupplierInvoiceHeader
    Inherits NavEndpointBase
    Public Sub New()
        ' GetResources requests this resource name for this class.
        ResourceName = "PurchaseInvoiceHeader"
    End Sub
End Class

''' <summary>
''' Like NavSupplierInvoiceHeader, this only sets ResourceName and leaves the page size to the base
''' class.
''' </summary>
Public Class NavVendorBankAccountList
    Inherits NavEndpointBase
    Public Sub New()
        ResourceName = "VendorBankAccountList"
    End Sub
End Class

Public Class NavVendorList
    Inherits NavEndpointBase
    Public Sub New(Optional maxItemsPerPage As Integer = 1000)
        ' GetResources requests this resource name for suppliers.
        ResourceName = "VendorList"
        Me.MaxItemsPerPage = maxItemsPerPage
    End Sub
    ''' <summary>
    ''' Bank giro, plus giro, second phone, customer number and pre-account are always blanked.
    ''' Manual values in those columns are lost on every sync.
    ''' </summary>
    Public Function MapToImportedSupplier(int_company As Integer, properties As Models.Content) As Data.imported_supplier
        ' Registration_No fills the organisation number and No fills the supplier number.
        ' int_nodelete starts at 0 here, and SetDataOnSupplierInDb never writes it, so later syncs
        ' keep whatever value the stored row has.
        Return New Data.imported_supplier() With {
                        .int_company = int_company,
                        .str_organisation_number = properties("Registration_No"),
                        .str_bgiro = "",
                        .str_pgiro = "",
                        .str_telephone = properties("Phone_No"),
                        .str_telephone2 = "",
                        .str_number = properties("No"),
                        .str_name = properties("Name"),
                        .str_our_customer_number = "",
                        .str_mailing_address = properties("Address"),
                        .str_zipcode = properties("Post_Code"),
                        .str_city = properties("City"),
                        .str_code_of_terms_of_payment = properties("Payment_Terms_Code"),
                        .str_mailing_address2 = properties("Address_2"),         'Must be overrided manually, might be "number plate"
                        .str_www = properties("Home_Page"),
                        .str_email = properties("E_Mail"),
                        .str_preacct = "",
                        .str_termsofpayment = properties("Payment_Terms_Code"),
                        .int_inactive = IIf(properties("Blocked").Trim() = "", 0, 1),
                        .int_nodelete = 0
        }
    End Function
    ''' <summary>
    ''' Rewrites every column set by MapToImportedSupplier except int_company and int_nodelete. The
    ''' blanked columns are blanked again on each update.
    ''' </summary>
    Public Sub SetDataOnSupplierInDb(properties As Models.Content, importedSupplier As Data.imported_supplier)
        importedSupplier.str_organisation_number = properties("Registration_No")
        ' Empty strings, not Nothing, are written, so these columns hold empty text after each
        ' sync.
        importedSupplier.str_bgiro = ""
        importedSupplier.str_pgiro = ""
        importedSupplier.str_telephone = properties("Phone_No")
        importedSupplier.str_telephone2 = ""
        ' Unlike the invoice updates, which leave the document number alone, the supplier number
        ' is overwritten from the feed's No.
        importedSupplier.str_number = properties("No")
        importedSupplier.str_name = properties("Name")
        importedSupplier.str_our_customer_number = ""
        importedSupplier.str_mailing_address = properties("Address")
        importedSupplier.str_zipcode = properties("Post_Code")
        importedSupplier.str_city = properties("City")
        ' Payment_Terms_Code fills both terms columns.
        importedSupplier.str_code_of_terms_of_payment = properties("Payment_Terms_Code")
        importedSupplier.str_mailing_address2 = properties("Address_2")         'Must be overrided manually, might be "number plate"
        importedSupplier.str_www = properties("Home_Page")
        importedSupplier.str_email = properties("E_Mail")
        importedSupplier.str_preacct = ""
        importedSupplier.str_termsofpayment = properties("Payment_Terms_Code")
        ' Blocked works as a flag. Any value that is not blank after trimming, such as "All",
        ' gives 1, and a blank or all-space value gives 0. IIf returns Object, which is converted
        ' to the field's type on assignment.
        importedSupplier.int_inactive = IIf(properties("Blocked").Trim() = "", 0, 1)
    End Sub
End Class

End Namespace
