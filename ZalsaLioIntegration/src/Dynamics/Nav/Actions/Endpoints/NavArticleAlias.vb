Imports ZalsaLio.Integration.Infrastructure.Extensions
Imports ZalsaLio.Data

Namespace Dynamics.Nav.Actions.Endpoints


    ''' <summary>
    ''' Endpoint for item cross-references. Each record becomes one imported_article_alias row.
    ''' </summary>
    Public Class NavArticleAlias
        Inherits NavEndpointBase

        ''' <summary>
        ''' NAME : NavArticleAlias
        ''' DESC : Creates a new instance of a NavArticleAlias object.
        ''' </summary>
        Public Sub New(Optional maxItemsPerPage As Integer = 1000)

            ' This must match the published resource name exactly, including the "ä";
            ' MaxItemsPerPage defaults to 1000 records per page.
            Me.ResourceName = "MelroroArtikelTvärReferenser"
            Me.MaxItemsPerPage = maxItemsPerPage

        End Sub

        ''' <summary>
        ''' NAME : MapToImportedArticleAlias
        ''' DESC : Maps to an imported_article_alias. 
        ''' </summary>
        ''' <param name="int_company"></param>
        ''' <param name="properties"></param>
        ''' <returns></returns>
        Public Function MapToImportedArticleAlias(ByVal int_company As Integer, ByVal properties As Models.Content) As imported_article_alias

            ' str_customer_no is filled from Cross_Reference_Type_No, not from a customer field of
            ' the record.
            Return New imported_article_alias() With {
                .int_company = int_company,
                .str_customer_no = properties.Item("Cross_Reference_Type_No"),
                .str_article_no = properties.Item("Item_No"),
                .str_alias = properties.Item("Description")
            }

        End Function

        ''' <summary>
        ''' NAME : SetDataOnEntityInDb
        ''' DESC : Sets the data from the NavArticleAlias on the EntityInDb (imported_article_alias).
        ''' </summary>
        ''' <param name="properties">Properties from native Nav entity.</param>
        ''' <param name="entityInDb">Imported_article_alias that is in local database.</param>
        Public Sub SetDataOnEntityInDb(ByVal properties As Models.Content, ByVal entityInDb As imported_article_alias)

            ' Only the alias text is refreshed. Company, customer number and article number keep
            ' the values they were created with.
            entityInDb.str_alias = properties.Item("Description")

        End Sub

    End Class

End Namespace
