Imports System.Globalization
Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Customer prices are stored in imported_discount. This class fills dec_price, while
    ''' NavRowDiscount fills dec_discount on the same type.
    ''' </summary>
    Public Class NavPrice
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavPrice
        ''' DESC : Creates a new instance of a NavPrice object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "MelroroFörsPriser"
            MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME  : MapToImportedDiscount
        ''' DESC  : Maps to an imported_discount. 
        ''' </summary>
        ''' <param name="int_company">Nav company to import from.</param>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <returns>New instance of imported_discount.</returns>
        Public Function MapToImportedDiscount(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_discount

            ' Unit_Price is read with the invariant culture as it arrives, with no dot-to-comma
            ' swap. A missing field gives 0; empty or non-numeric text throws FormatException.
            Return New imported_discount() With {
                .int_company = int_company,
                .str_article_no = properties.Item("Item_No"),
                .str_customer_no = properties.Item("Sales_Code"),
                .dec_price = Convert.ToDecimal(properties.Item("Unit_Price"), CultureInfo.InvariantCulture)
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavPrice on the entityInDb (imported_discount).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">imported_discount that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_discount)

            ' Only the price changes. Article and customer numbers keep their stored values.
            entityInDb.dec_price = Convert.ToDecimal(properties.Item("Unit_Price"), CultureInfo.InvariantCulture)

        End Sub

    End Class

End Namespace
