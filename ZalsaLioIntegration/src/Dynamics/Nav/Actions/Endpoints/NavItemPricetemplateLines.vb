Imports ZalsaLio.Data.Models
Imports ZalsaLio.Integration.Infrastructure.Extensions

Namespace Dynamics.Nav.Actions.Endpoints


    Public Class NavItemPricetemplateLines
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavItemPricetemplateLines
        ''' DESC : Creates a new instance of a NavItemPricetemplateLines object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "ItemPricetemplateLines"
            MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME  : MapToImportedPrice
        ''' DESC  : Maps to an imported_price. 
        ''' </summary>
        ''' <param name="int_company">Nav company to import from.</param>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <returns>New instance of imported_price.</returns>
        Public Function MapToImportedPrice(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_price

            ' Template fills str_pricelist. The three dates pass through ToNullableDate, and
            ' Unit_Price uses the dot-to-comma parse, which throws FormatException on empty text.
            Return New imported_price() With {
                .int_company = int_company,
                .str_pricelist = properties.Item("Template"),
                .str_no = properties.Item("Item_No"),
                .dec_price = Double.Parse(Replace(properties.Item("Unit_Price"), ".", ",")),
                .date_end = properties.Item("End_Date").ToNullableDate(),
                .date_modified = properties.Item("Last_Date_Modified").ToNullableDate(),
                .date_start = properties.Item("Start_Date").ToNullableDate()
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavItemPricetemplateLines on the entityInDb (imported_price).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">Imported_price that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_price)

            ' Price and all three dates are overwritten from the record. Company, price list and
            ' item number stay as first stored.
            entityInDb.dec_price = Double.Parse(Replace(properties.Item("Unit_Price"), ".", ","))
            entityInDb.date_end = properties.Item("End_Date").ToNullableDate()
            entityInDb.date_modified = properties.Item("Last_Date_Modified").ToNullableDate()
            entityInDb.date_start = properties.Item("Start_Date").ToNullableDate()

        End Sub

    End Class

End Namespace
