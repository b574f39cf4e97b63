Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints

    Public Class NavGlAccount
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavGlAccount
        ''' DESC : Creates a new instance of a NavGlAccount object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at 0.
            Me.ResourceName = "GLAccountList"

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedAccount
        ''' DESC : Maps to an imported_account.
        ''' </summary>
        ''' <param name="int_company"></param>
        ''' <param name="properties"></param>
        ''' <returns></returns>
        Public Function MapToImportedAccount(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_account

            ' Only the exact text "false" counts as unblocked. Any other Blocked value, including
            ' an empty one, gives int_inactive 1. Both allowed flags are set to 2 only when the
            ' row is created.
            Return New imported_account() With {
                .int_company = int_company,
                .str_number = properties.Item("No"),
                .str_text = properties.Item("Name"),
                .int_inactive = IIf(properties.Item("Blocked") = "false", 0, 1),
                .int_profitcentreallowed = 2,
                .int_projectallowed = 2
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnAccountInDb
        ''' DESC : Sets the data from the NavGlAccount on the EntityInDb (imported_account).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="accountInDb">Imported_account that is in local database.</param>
        Public Sub SetDataOnAccountInDb(ByVal properties As Models.Content, ByVal accountInDb As imported_account)

            ' Only the name and the inactive flag are refreshed, so int_profitcentreallowed and
            ' int_projectallowed keep whatever the local row holds.
            accountInDb.str_text = properties.Item("Name")
            accountInDb.int_inactive = IIf(properties.Item("Blocked") = "false", 0, 1)

        End Sub

    End Class

End Namespace
