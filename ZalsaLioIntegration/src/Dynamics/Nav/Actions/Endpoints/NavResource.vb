Imports ZalsaLio.Integration.Infrastructure.Extensions

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Resources are written to the same two targets as NavItemList, but the fields come from Name
    ''' and Unit_Cost instead of Description and Unit_Cost_Local.
    ''' </summary>
    Public Class NavResource
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavResource
        ''' DESC : Creates a new instance of a NavResource object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ResourceName = "ResourceList"
            MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedEntity
        ''' DESC : Maps to an article. 
        ''' </summary>
        ''' <param name="properties"></param>
        ''' <returns>New instance of an Article.</returns>
        Public Function MapToImportedEntity(ByVal properties As Models.Content) As Data.Models.article

            ' time_created takes local time from Now. str_no is written only on create.
            Return New Data.Models.article() With {
                .str_no = properties.Item("No"),
                .str_name = properties.Item("Name"),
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
            entityInDb.str_name = properties.Item("Name")
            entityInDb.time_modified = Now

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedEntity
        ''' DESC : Maps to an imported_article. 
        ''' </summary>
        ''' <param name="intCompany">Nav company to import from.</param>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <returns>New instance of a Imported_article object.</returns>
        Public Function MapToImportedEntity(ByVal intCompany As Integer, properties As Models.Content) As Data.imported_article

            ' Unit_Cost uses the dot-to-comma parse. An empty or non-numeric value throws
            ' FormatException.
            Return New Data.imported_article() With {
                .int_company = intCompany,
                .str_no = properties.Item("No"),
                .dec_pricebuy = Double.Parse(Replace(properties.Item("Unit_Cost"), ".", ",")),
                .str_name = properties.Item("Name")
                                             }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavArticle on the EntityInDb (imported_article).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">Imported_article that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As Data.imported_article)

            ' Price and name are overwritten. Company and article number stay as first stored.
            entityInDb.dec_pricebuy = Double.Parse(Replace(properties.Item("Unit_Cost"), ".", ","))
            entityInDb.str_name = properties.Item("Name")

        End Sub

    End Class

End Namespace
