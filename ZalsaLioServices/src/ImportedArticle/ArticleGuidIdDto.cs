/*
 * Carries the company id and article number used to look up an article's Guid. Both are forwarded
 * to the wrapped model on each read.
 */
using ZalsaLio.Core.Infrastructure.ImportedArticle;
using ZalsaLio.Core.Services.ImportedArticle;

namespace ZalsaLio.Services.ImportedArticle
{
    public class ArticleGuidIdDto : IArticleGuidIdDto
    {
        private readonly IArticleGuidIdModel _model;

        public int CompanyId => _model.CompanyId;

        public string ArticleNumber => _model.ArticleNumber;

        public ArticleGuidIdDto(IArticleGuidIdModel model)
        {
            _model = model;
        }

    }
}
