Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints
    ''' <summary>
    ''' Ledger postings from the Finansposter resource, stored as imported_voucher rows.
    ''' </summary>
    Public Class NavFinansposter
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavFinansposter
        ''' DESC : Creates a new instance of a NavFinansposter object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            Me.ResourceName = "Finansposter"
            Me.MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedVoucher
        ''' DESC : Maps to an imported_voucher. 
        ''' </summary>
        ''' <param name="int_company"></param>
        ''' <param name="properties"></param>
        ''' <returns></returns>
        Public Function MapToImportedVoucher(ByVal int_company As Integer,
                                             ByVal properties As Models.Content,
                                             ByVal int_project0 As Integer,
                                             ByVal int_project1 As Integer,
                                             ByVal int_project2 As Integer,
                                             ByVal str_project As String) As imported_voucher

            ' The project values come from the caller, not from the record. The document number is
            ' always taken from Document_No, whatever the source code. Amount goes through the
            ' dot-to-comma swap, so an empty or non-numeric value throws FormatException.
            Return New imported_voucher() With {
                                    .int_company = int_company,
                                    .int_documentno = properties.Item("Document_No"),
                                    .time_date = Left(properties.Item("Posting_Date"), 10),
                                    .str_info = properties.Item("Description"),
                                    .dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ",")),
                                    .int_project0 = int_project0,
                                    .int_project1 = int_project1,
                                    .int_project2 = int_project2,
                                    .str_project = str_project,
                                    .int_row = properties.Item("Entry_No"),
                                    .str_account_number = properties.Item("G_L_Account_No")
                                             }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntryInDb
        ''' DESC : Sets the data from the Nav object on the EntityInDb (imported_voucher).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="importedVoucher">Object that is in local database.</param>
        ''' <param name="int_project0"></param>
        ''' <param name="int_project1"></param>
        ''' <param name="int_project2"></param>
        ''' <param name="str_project"></param>
        Public Sub SetDataOnEntryInDb(ByVal properties As Models.Content, ByVal importedVoucher As imported_voucher,
                                      ByVal int_project0 As Integer,
                                      ByVal int_project1 As Integer,
                                      ByVal int_project2 As Integer,
                                      ByVal str_project As String)

            ' Company and document number are left untouched. Every other field, including
            ' Entry_No and the account number, is overwritten from the record or from the caller's
            ' project values.
            importedVoucher.time_date = Left(properties.Item("Posting_Date"), 10)
            importedVoucher.str_info = properties.Item("Description")
            ' Uses the same dot-to-comma swap as on create, so both paths parse an amount the same
            ' way.
            importedVoucher.dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ","))

            'Not existing in the OData export from IC-Web 
            importedVoucher.int_project0 = int_project0
            importedVoucher.int_project1 = int_project1
            importedVoucher.int_project2 = int_project2
            importedVoucher.str_project = str_project

            ' Row number and account number are rewritten on every update, unlike most other
            ' endpoints, which keep their identifying fields.
            importedVoucher.int_row = properties.Item("Entry_No")
            importedVoucher.str_account_number = properties.Item("G_L_Account_No")

        End Sub

    End Class

End Namespace
