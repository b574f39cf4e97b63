/*
 * Maps an Ahlsell price sync's numbered ExternalSyncConfig parameters onto named import settings.
 * Each property reads the wrapped config when it is accessed, rather than copying values when the
 * object is constructed.
 */
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.ArticlePrice;

public class AhlsellArticlePriceImportConfig : BaseExternalSyncConfig, IAhlsellArticlePriceImportConfig
{
    private readonly ExternalSyncConfig _syncConfig;

    public AhlsellArticlePriceImportConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
    {
        _syncConfig = syncConfig;
    }
    
    public string ArticleFile => _syncConfig.Parameter1;
    public string DiscountFile => _syncConfig.Parameter2;
    public string ArticleNoPrefix => _syncConfig.Parameter3;
    
    /// <summary>
    /// A null or empty Parameter4 falls back to "Ahlsell"; whitespace or any other text is used as
    /// given.
    /// </summary>
    public string SupplierName  => String.IsNullOrEmpty(_syncConfig.Parameter4) ? "Ahlsell" : _syncConfig.Parameter4;
    public bool ImportPricelist => _syncConfig.Parameter5.ToBoolean();
    
    public int? ArticleCategory => _syncConfig.Parameter9.ToNullableInt();
}
