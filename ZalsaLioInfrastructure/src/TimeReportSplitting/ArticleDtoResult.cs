/*
 * Carries an article's number and name alongside the number and name it was imported under, with
 * no logic of its own.
 */
using ZalsaLio.Core.Infrastructure.TimeReportSplitting;

namespace ZalsaLio.Infrastructure.TimeReportSplitting
{
    public class ArticleDtoResult : IArticleDtoResult
    {
        public string ArticleNumber { get ; set; }
        public string Name { get ; set; }
        public string ImportedArticleNumber { get ; set; }
        public string ImportedName { get ; set; }
    }
}
