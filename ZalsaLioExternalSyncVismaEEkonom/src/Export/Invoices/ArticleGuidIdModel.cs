/*
 * Key of company id and article number, passed to the imported article service to look up that
 * article's GUID.
 */
using ZalsaLio.Core.Services.ImportedArticle;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Export.Invoices;

public class ArticleGuidIdModel : IArticleGuidIdModel
{
    public int CompanyId { get; }
    public string ArticleNumber { get; }

    public ArticleGuidIdModel(int companyId, string articleNumber)
    {
        CompanyId = companyId;
        ArticleNumber = articleNumber;
    }
}
