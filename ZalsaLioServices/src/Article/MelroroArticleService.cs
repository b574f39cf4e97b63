/*
 * Service facade for article imports and for supplier or category lookups. The import methods wrap
 * the caller's model in an ArticleImportDto and return the repository's success flag unchanged.
 * The supplier- and category-identification imports forward their raw arguments instead. Lookup
 * results are wrapped in result adapters, so callers receive adapter objects rather than the
 * repository's result types.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Services.Article
{
    public class MelroroArticleService : IMelroroArticleService
    {
        private readonly IArticleRepository _articleRepository;

        public MelroroArticleService( IArticleRepository articleRepository)
        {
            _articleRepository = articleRepository;
        }

        public bool Import(IImportMelroroArticleModel model)
        {
            return _articleRepository.Import(new ArticleImportDto(model));
        }

        public bool ImportByArticleNo(IImportMelroroArticleModel model)
        {
           return _articleRepository.ImportByArticleNo(new ArticleImportDto(model));
        }

        public IArticleSupplierModelResult FindOrAddSupplier(IFindOrAddSupplierModel model)
        {
            var result = _articleRepository.FindOrAddSupplier(new FindOrAddSupplierDto(model));

            // ArticleSupplierModelResult leaves Parameter null, so a found or added supplier is
            // returned without a parameter even if the repository result has one.
            return new ArticleSupplierModelResult(result);
        }

        public bool ImportArticleWithParameterIdentification(IImportMelroroArticleModel dto)
        {
            return _articleRepository.ImportArticleWithParameterIdentification(new ArticleImportDto(dto));
        }

        public bool ImportArticleSupplierBySupplierIdentification(int? supplierIdentication, string supplierName)
        {
            return _articleRepository.ImportArticleSupplierBySupplierIdentification(supplierIdentication, supplierName);
        }

        public bool ImportArticleCategoryBySupplierIdentification(int? supplierIdentication, string categoryName)
        {
            return _articleRepository.ImportArticleCategoryBySupplierIdentification(supplierIdentication, categoryName);
        }

        public IEnumerable<IArticleCategoryModelResult> FindArticleCategoryBySupplierIdentification()
        {
            // ToList runs the repository query once, when this method is called. Select stays
            // deferred, so new wrapper objects are created on every enumeration of the returned
            // sequence.
            return _articleRepository.ListArticleCategoriesWithSupplierIdentification().ToList().Select(x => 
            new ArticleCategoryModelResult(x));
        }

        public IEnumerable<IArticleSupplierModelResult> ListArticleSuppliersWithSupplierIdentification()
        {
            // Uses the with-parameter wrapper so that each listed supplier keeps its Parameter.
            return _articleRepository.ListArticleSuppliersWithSupplierIdentification().ToList().Select(x =>
            new ArticleSupplierWithParameterModelResult(x));
        }
    }
}
