/*
 * Article import operations over one repository. Import and GetGuidId wrap the caller's model in a
 * DTO first, while DeleteAll passes the company id directly.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedArticle;
using ZalsaLio.Core.Services.ImportedArticle;

namespace ZalsaLio.Services.ImportedArticle
{
    public class ImportedArticleService : IImportedArticleService
    {
        private readonly IImportedArticleRepository _importedArticleRepository;

        public ImportedArticleService(IImportedArticleRepository importedArticleRepository)
        {
            _importedArticleRepository = importedArticleRepository;
        }

        /// <summary>
        /// Returns the repository's flag unchanged.
        /// </summary>
        public bool Import(IImportedArticleModel model)
        {
            return _importedArticleRepository.Import(new ImportedArticleDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _importedArticleRepository.DeleteAll(companyId);
        }

        /// <summary>
        /// Returns the repository's Guid? as is, including null.
        /// </summary>
        public Guid? GetGuidId(IArticleGuidIdModel model)
        {
            return _importedArticleRepository.GetGuidId(new ArticleGuidIdDto(model));
        }
    }
}
