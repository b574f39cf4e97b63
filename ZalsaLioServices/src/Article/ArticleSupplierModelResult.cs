/*
 * Wraps a repository supplier result for callers and exposes its number and name. Parameter is not
 * taken from the result; it is a settable property that starts null.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.Services.Article
{
    public class ArticleSupplierModelResult : IArticleSupplierModelResult
    {
        private readonly IMelroroArticleSupplierDtoResult _supplier;

        public int? SupplierNumber => _supplier.SupplierNo;

        public string Name => _supplier.Name;

        public string? Parameter { get; set; }

        public ArticleSupplierModelResult(IMelroroArticleSupplierDtoResult supplier)
        {
            _supplier = supplier;
        }
    }
}
