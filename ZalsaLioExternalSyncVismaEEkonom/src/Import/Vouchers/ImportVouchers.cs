/*
 * Copies ledger voucher rows from the accounting API into the imported-voucher store. It writes
 * one imported record per row that has a project and whose account is not on the excluded list.
 * Each record combines the row, the project's number (kept raw and also parsed into segments), the
 * voucher's document number and up to three cost-centre short names. The config supplies the
 * resync switch, the fetch start, the company and the excluded accounts.
 */
using System.Linq;
using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.ProjectSegments;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Vouchers
{
    public class ImportVouchers : BaseExternalSync
    {
        private readonly IVismaEEkonomiRepository _vismaEEkonomiRepository;
        private readonly IImportedVoucherService _importedVoucherService;
        private readonly IImportVouchersConfig _config;
        private readonly IProjectSegmentsParser _projectSegmentsParser;

        public ImportVouchers(IVismaEEkonomiRepository vismaEEkonomiRepository, IImportedVoucherService importedVoucherService, IImportVouchersConfig config, IProjectSegmentsParser projectSegmentsParser)
        {
            _vismaEEkonomiRepository = vismaEEkonomiRepository;
            _importedVoucherService = importedVoucherService;
            _config = config;
            _projectSegmentsParser = projectSegmentsParser;
        }

        public override IExternalSyncResult Run()
        {
            // Resync wipes every imported voucher of the company before fetching, so the run
            // rebuilds the set from FetchFrom onward. Deleting after the import instead would
            // remove the rows just written.
            if (_config.Resync)
            {
                _importedVoucherService.DeleteAll(_config.CompanyId);
            }

            var vouchers = _vismaEEkonomiRepository.GetVouchers(_config.FetchFrom);
            var anyModified = false;

            foreach (var voucher in vouchers)
            {
                // Numbering restarts at 1 for every voucher and advances only for rows that pass
                // the filter. With rows A (no project), B and C, B gets 1 and C gets 2.
                var lineNumber = 1;

                // Rows with no project id are skipped, which is what lets the null-forgiving
                // ProjectId! below hold.
                foreach (var row in voucher.Rows.Where(x => !string.IsNullOrEmpty(x.ProjectId) && !_config.ExcludedAccounts.Contains(x.AccountNumber)))
                {
                    var project = _vismaEEkonomiRepository.GetProjectsWithId(row.ProjectId!);
                    // This is looked up again for each kept row of the same voucher, although it
                    // depends only on the voucher.
                    string? voucherDocumentNumber = _vismaEEkonomiRepository.GetVoucherDocumentNumber(voucher);

                    string? costCenter1 = _vismaEEkonomiRepository.GetProfitCentreItemShortNameWithId(row.CostCenterItemId1);
                    string? costCenter2 = _vismaEEkonomiRepository.GetProfitCentreItemShortNameWithId(row.CostCenterItemId2);
                    string? costCenter3 = _vismaEEkonomiRepository.GetProfitCentreItemShortNameWithId(row.CostCenterItemId3);

                    // The project's Number is stored as given and is also handed to the segment
                    // parser.
                    string? projectSegments = project.Number;
                    var parsedProjectSegments = _projectSegmentsParser.Parse(projectSegments);

                    _importedVoucherService.Import(new ImportVouchersModel(_config, voucher, row, HelperMethods.GetSum(row.CreditAmount, row.DebitAmount), projectSegments, voucherDocumentNumber.ToNullableInt(), lineNumber, parsedProjectSegments, costCenter1, costCenter2, costCenter3));
                    // This is set once any row is imported. A run that finds no qualifying rows
                    // therefore reports no modification, even if Resync deleted data.
                    anyModified = true;
                    lineNumber++;
                }
            }

            return Completed(anyModified);
        }
    }
}
