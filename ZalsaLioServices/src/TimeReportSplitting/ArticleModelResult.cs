/*
 * Snapshots an article DTO into a model result. The four fields are copied in the constructor, so
 * reassigning them on the DTO afterwards does not show here, unlike in the read-through wrappers.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class ArticleModelResult : IArticleModelResult
    {
        public ArticleModelResult(IArticleDtoResult dto)
        {
            ArticleNumber = dto.ArticleNumber;
            Name = dto.Name;
            ImportedArticleNumber = dto.ImportedArticleNumber;
            ImportedName = dto.ImportedName;
        }

        public string ArticleNumber { get; }
        public string Name { get; }
        public string ImportedArticleNumber { get; }
        public string ImportedName { get; }
    }
}
