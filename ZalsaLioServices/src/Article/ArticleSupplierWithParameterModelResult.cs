/*
 * Works like ArticleSupplierModelResult, except that Parameter also reads through to the
 * repository result, so listings that carry a supplier parameter keep it. All three properties are
 * live reads.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.Services.Article
{
    public class ArticleSupplierWithParameterModelResult : IArticleSupplierModelResult
    {
        private readonly IMelroroArticleSupplierDtoResult _supplier;

        public int? SupplierNumber => _supplier.SupplierNo;

        public string Name => _supplier.Name;

        public string? Parameter => _supplier.Parameter;

        public ArticleSupplierWithParameterModelResult(IMelroroArticleSupplierDtoResult supplier)
        {
            _supplier = supplier;
        }
    }
}
