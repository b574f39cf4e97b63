/*
 * Imports article aliases one at a time by wrapping each model in ImportedArticleAliasDto and
 * returning the repository's boolean result. DeleteAll removes a company's aliases, with the
 * company id passed as given.
 */
using ZalsaLio.Core.Infrastructure.ImportedArticleAlias;
using ZalsaLio.Core.Services.ImportedArticleAlias;

namespace ZalsaLio.Services.ImportedArticleAlias
{
    public class ImportedArticleAliasService : IImportedArticleAliasService
    {
        private readonly IImportedArticleAliasRepository _importedArticleAliasRepository;

        public ImportedArticleAliasService(IImportedArticleAliasRepository importedArticleAliasRepository)
        {
            _importedArticleAliasRepository = importedArticleAliasRepository;
        }

        public bool Import(IImportedArticleAliasModel model)
        {
            return _importedArticleAliasRepository.Import(new ImportedArticleAliasDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _importedArticleAliasRepository.DeleteAll(companyId);
        }
    }
}
