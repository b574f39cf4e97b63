Imports System.Globalization
Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Line discounts are stored in imported_discount. The article number is read from Code, not
    ''' from Item_No as in NavPrice.
    ''' </summary>
    Public Class NavRowDiscount
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavRowDiscount
        ''' DESC : Creates a new instance of a NavRowDiscount object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "MelroroFörsRadRabatter"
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

            ' Line_Discount_Percent is read with the invariant culture as it arrives, with no
            ' dot-to-comma swap. A missing field gives 0; empty text throws FormatException.
            Return New imported_discount() With {
                .int_company = int_company,
                .str_article_no = properties.Item("Code"),
                .str_customer_no = properties.Item("Sales_Code"),
                .dec_discount = Convert.ToDecimal(properties.Item("Line_Discount_Percent"), CultureInfo.InvariantCulture)
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavRowDiscount on the entityInDb (imported_discount).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">imported_discount that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_discount)

            ' Only the discount changes. Article and customer numbers keep their stored values.
            entityInDb.dec_discount = Convert.ToDecimal(properties.Item("Line_Discount_Percent"), CultureInfo.InvariantCulture)

        End Sub

    End Class

End Namespace
