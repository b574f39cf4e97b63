/*
 * Passes only the supplier name from a find-or-add model through to the repository DTO, reading it
 * from the model at access time.
 */
using ZalsaLio.Core.Infrastructure.Article;
using ZalsaLio.Core.Services.Article;

namespace ZalsaLio.Services.Article
{
    public class FindOrAddSupplierDto : IFindOrAddMelroroArticleSupplierDto
    {
        private readonly IFindOrAddSupplierModel _model;

        public string SupplierName => _model.SupplierName;

        public FindOrAddSupplierDto(IFindOrAddSupplierModel model)
        {
            _model = model;
        }
    }
}
