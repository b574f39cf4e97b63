namespace ZalsaLio.Core.Types
{
    /// <summary>
    /// Resource type (int_resourcetype) numbers compared with ExternalSyncConfig.ResourceType; ARTICLE_SUPPLIER is
    /// Enums.ExternalSyncType's ImportKlarPrisArticleSupplier.
    /// </summary>
    public static class TypeResource
    {
        public const int ARTICLE_SUPPLIER = 384;
    }
}
