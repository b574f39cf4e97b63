/*
 * Numeric ids of the import kinds, set explicitly and not sequential.
 */
namespace ZalsaLio.ExternalSync.Upsales {
    public enum ResourceType : int {
        ArticleImport = 208,
        ProjectAndOrderImport = 210,
        MelroroArticleImport = 211,
        CustomerImport = 216
    }
}
