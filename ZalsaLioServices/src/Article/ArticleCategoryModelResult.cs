/*
 * Maps a repository article-category result onto the service result interface and renames
 * CategoryNo to CategoryNumber. Every property reads through to the wrapped result instead of
 * copying it.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.Services.Article
{
    public class ArticleCategoryModelResult : IArticleCategoryModelResult
    {
        private readonly IMelroroArticleCategoryDtoResult _category;

        public int? CategoryNumber => _category.CategoryNo;

        public string? Name => _category.Name;

        public string? Parameter => _category.Parameter;

        public ArticleCategoryModelResult(IMelroroArticleCategoryDtoResult category)
        {
            _category = category;
        }
    }
}
