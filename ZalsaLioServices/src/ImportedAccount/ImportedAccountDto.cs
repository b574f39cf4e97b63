/*
 * Adapts an imported account model to the repository DTO by forwarding each field on read. The
 * number and text go through the Truncate extension with lengths 6 and 59 respectively.
 */
using ZalsaLio.Core.Infrastructure.ImportedAccount;
using ZalsaLio.Core.Services.ImportedAccount;
using ZalsaLio.Core.Types.Extensions.String.Truncate;

namespace ZalsaLio.Services.ImportedAccount
{
    public class ImportedAccountDto : IImportedAccountDto
    {
        private readonly IImportedAccountModel _model;

        public int? Company => _model.Company;
        public string Number => _model.Number.Truncate(6);
        public string Text => _model.Text.Truncate(59);
        public int? ProjectAllowed => _model.ProjectAllowed;
        public int? ProfitCentreAllowed => _model.ProfitCentreAllowed;
        public bool Inactive => _model.Inactive;
        public int? NoExport => _model.NoExport;

        public ImportedAccountDto(IImportedAccountModel model)
        {
            _model = model;
        }
    }
}
