/*
 * Exposes an article model result through the DTO interface the repository accepts. The article
 * number, name and their imported counterparts are read from the wrapped model on each access.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;
using ZalsaLio.Core.Services.TimeReportSplitting;

namespace ZalsaLio.Services.TimeReportSplitting
{
    public class ArticleDto : IArticleDto
    {
        public ArticleDto(IArticleModelResult article)
        {
            _article = article;
        }

        private readonly IArticleModelResult _article;

        public string ArticleNumber => _article.ArticleNumber;
        public string Name => _article.Name;
        public string ImportedArticleNumber => _article.ImportedArticleNumber;
        public string ImportedName => _article.ImportedName;
    }
}
