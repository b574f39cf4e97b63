Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints


    Public Class NavPriceList
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavPriceList
        ''' DESC : Creates a new instance of a NavPriceList object.
        ''' </summary>
        Public Sub New()

            ' MaxItemsPerPage is not set here, so it stays at 0.
            ResourceName = "PriceList"

        End Sub

        ''' <summary>
        ''' NAME  : MapToImportedPricelist
        ''' DESC  : Maps to an imported_pricelist. 
        ''' </summary>
        ''' <param name="int_company">Nav company to import from.</param>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <returns>New instance of imported_pricelist.</returns>
        Public Function MapToImportedPricelist(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_pricelist

            ' Code becomes str_no, and that value is never changed by the update.
            Return New imported_pricelist() With {
                .int_company = int_company,
                .str_no = properties.Item("Code"),
                .str_name = properties.Item("Name")
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavPriceList on the entityInDb (imported_pricelist).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">imported_pricelist that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_pricelist)

            ' Only the name is refreshed. Company and price list number stay as first stored.
            entityInDb.str_name = properties.Item("Name")

        End Sub

    End Class

End Namespace
