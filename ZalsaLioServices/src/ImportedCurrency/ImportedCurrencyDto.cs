/*
 * Adapts an imported currency model to the repository DTO. The company, code and no-delete values
 * are read from the wrapped model on each access.
 */
using System;
using ZalsaLio.Core.Infrastructure.ImportedCurrency;
using ZalsaLio.Core.Services.ImportedCurrency;

namespace ZalsaLio.Services.ImportedCurrency
{
    public class ImportedCurrencyDto : IImportedCurrencyDto
    {
        private readonly IImportedCurrencyModel _model;

        public ImportedCurrencyDto(IImportedCurrencyModel model)
        {
            _model = model;
        }

        public int? Company => _model.Company;
        public string Code => _model.Code;
        public int? NoDelete => _model.NoDelete;
        public Guid? GuidId { get; }
    }
}
