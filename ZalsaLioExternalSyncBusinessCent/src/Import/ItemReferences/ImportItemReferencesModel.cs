/*
 * Adapts one fetched item reference to the article alias import model. It maps ArticleNo to
 * ArticleNumber, passes the customer number and alias through, and reads the company id from the
 * configuration.
 */
using ZalsaLio.Core.Services.ImportedArticleAlias;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ItemReferences;

internal class ImportItemReferencesModel : IImportedArticleAliasModel
{
    private readonly ImportItemReferencesConfig _config;
    private readonly ItemReference _itemReference;

    public ImportItemReferencesModel(
        ImportItemReferencesConfig config,
        ItemReference itemReference
    )
    {
        _config = config;
        _itemReference = itemReference;
    }

    public int CompanyId => _config.CompanyId;

    public string CustomerNumber => _itemReference.CustomerNumber;

    public string ArticleNumber => _itemReference.ArticleNo;

    public string Alias => _itemReference.Alias;
    /// <summary>
    /// Always null for imported aliases.
    /// </summary>
    public int? NoDelete => null;
}
