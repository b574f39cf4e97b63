Imports ZalsaLio.Integration.Infrastructure.Extensions

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Writes to two targets, the article model and imported_article, and has a separate create and
    ''' update method for each.
    ''' </summary>
    Public Class NavItemList
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavItemList
        ''' DESC : Creates a new instance of a NavItemList object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "ItemList"
            MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedEntity
        ''' DESC : Maps to an article. 
        ''' </summary>
        ''' <param name="properties"></param>
        ''' <returns>New instance of an Article.</returns>
        Public Function MapToImportedEntity(ByVal properties As Models.Content) As Data.Models.article

            ' time_created takes local time from Now. str_no is written only here and is never
            ' changed by the update.
            Return New Data.Models.article() With {
                .str_no = properties.Item("No"),
                .str_name = properties.Item("Description"),
                .time_created = Now
                                             }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavArticle on the EntityInDb.
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">EntityInDb that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As Data.Models.article)

            ' Only the name and time_modified change. str_no and time_created keep their stored
            ' values.
            entityInDb.str_name = properties.Item("Description")
            entityInDb.time_modified = Now

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedEntity
        ''' DESC : Maps to an imported_article. 
        ''' </summary>
        ''' <param name="intCompany"></param>
        ''' <param name="properties"></param>
        ''' <returns>New instance of an imported article.</returns>
        Public Function MapToImportedEntity(ByVal intCompany As Integer, properties As Models.Content) As Data.imported_article

            ' The buy price comes from Unit_Cost_Local, while NavResource and NavResourceGroupList
            ' read Unit_Cost. It goes through the dot-to-comma parse, and an empty value throws
            ' FormatException.
            Return New Data.imported_article() With {
                .int_company = intCompany,
                .str_no = properties.Item("No"),
                .dec_pricebuy = Double.Parse(Replace(properties.Item("Unit_Cost_Local"), ".", ",")),
                .str_name = properties.Item("Description")
                                             }

        End Function
        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavArticle on the EntityInDb (imported_article).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">Imported_article that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As Data.imported_article)

            ' Price and name are both overwritten. Company and article number are left as first
            ' stored.
            entityInDb.dec_pricebuy = Double.Parse(Replace(properties.Item("Unit_Cost_Local"), ".", ","))
            entityInDb.str_name = properties.Item("Description")

        End Sub

    End Class

End Namespace
