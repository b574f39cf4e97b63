/*
 * Wraps an ISalesmanImportDtoResult and passes its Id, ImportStatus and Warning straight through
 * on each read, keeping no other state.
 */
using ZalsaLio.Core.Infrastructure.Salesman;
using ZalsaLio.Core.Services.SalesmanImport;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Import.SalesmanImport
{
    public class SalesmanImportModelResult : ISalesmanImportModelResult
    {
        private readonly ISalesmanImportDtoResult _salesman;

        public int Id => _salesman.Id;
        public SalesmanImportStatus ImportStatus => _salesman.ImportStatus;
        public string Warning => _salesman.Warning;

        public SalesmanImportModelResult
            (ISalesmanImportDtoResult salesman)
        {
            _salesman = salesman;
        }
    }
}
