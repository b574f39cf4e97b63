' Names the GeneralLedgerEntries resource and turns one of its records into a new
' imported_voucher. The project fields come from the caller, not from the record. The document
' number and voucher type are filled in only for two source codes, and there is no method here to
' update an existing voucher.
Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints
    Public Class NavGeneralLedgerEntries
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavGeneralLedgerEntries
        ''' DESC : Creates a new instance of a NavGeneralLedgerEntries object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            Me.ResourceName = "GeneralLedgerEntries"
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

            ' These stay 0 and an empty type when Source_Code matches neither SALG nor KJØP.
            Dim intDocumentNo As Integer = 0
            Dim strType As String = ""

            If properties.Item("Source_Code") = "SALG" Then
                intDocumentNo = properties.Item("Document_No")
                strType = "F"
            End If

            ' The two checks are independent, and one code cannot equal both, so at most one of
            ' them sets the pair.
            If properties.Item("Source_Code") = "KJØP" Then
                intDocumentNo = properties.Item("Document_No")
                strType = "L"
            End If

            ' Description is cut to its first 500 characters. Amount swaps dot for comma before a
            ' current-culture Double.Parse, so "-40.5" gives -40.5 where comma is the decimal
            ' separator. int_deleted starts at 0.
            Return New imported_voucher() With {
                .int_company = int_company,
                .int_row = properties.Item("Entry_No"),
                .int_verification = properties.Item("Transaction_No"),
                .str_account_number = properties.Item("G_L_Account_No"),
                .time_date = Left(properties.Item("Posting_Date"), 10),
                .str_info = Left(properties.Item("Description"), 500),
                .dec_sum = Double.Parse(Replace(properties.Item("Amount"), ".", ",")),
                .int_project0 = int_project0,
                .int_project1 = int_project1,
                .int_project2 = int_project2,
                .str_project = str_project,
                .str_type = strType,
                .int_documentno = intDocumentNo,
                .int_deleted = 0
            }

        End Function

    End Class

End Namespace
