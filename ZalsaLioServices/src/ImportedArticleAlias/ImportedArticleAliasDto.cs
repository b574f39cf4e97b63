/*
 * Adapts an article alias model to the repository DTO. Each property is read from the wrapped
 * model at access time, so the DTO holds no copy and reflects later changes to the model.
 */
using ZalsaLio.Core.Infrastructure.ImportedArticleAlias;
using ZalsaLio.Core.Services.ImportedArticleAlias;

namespace ZalsaLio.Services.ImportedArticleAlias
{
    public class ImportedArticleAliasDto : IImportedArticleAliasDto
    {

        private readonly IImportedArticleAliasModel _model;
        public ImportedArticleAliasDto(IImportedArticleAliasModel model)
        {
            _model = model;
        }

        public int CompanyId => _model.CompanyId;

        public string CustomerNumber => _model.CustomerNumber;

        public string ArticleNumber => _model.ArticleNumber;

        public string Alias => _model.Alias;

        public int? NoDelete => _model.NoDelete;

    }
}
