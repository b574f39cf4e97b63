using ZalsaLio.Core.Services.ImportedVoucher;
using ZalsaLio.ExternalSync.VismaEEkonomi.Import.Common;
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models.Import;
using ZalsaLio.Core.Types.ProjectSegments;
using System;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.Vouchers
{
    /// <summary>
    /// One instance per voucher row. Voucher-level fields repeat on every row of the same voucher,
    /// and Row tells the rows apart.
    /// </summary>
    public class ImportVouchersModel : IImportedVoucherModel
    {
        private readonly IImportVouchersConfig _config;
        private readonly Voucher _voucher;
        private readonly VoucherRow _voucherRow;
        private readonly int _row;
        private readonly IProjectSegments _projectSegments;
        private readonly string _costCenter1Name;
        private readonly string _costCenter2Name;
        private readonly string _costCenter3Name;

        public int? DocumentNumber { get; }

        public string Type => _voucher.VoucherTypeTranslated;

        public int? Company => _config.CompanyId;

        /// <summary>
        /// Only the date part is kept, as "yyyy-MM-dd".
        /// </summary>
        public string Date => _voucher.VoucherDate.ToString("yyyy-MM-dd");

        public string Info => _voucher.VoucherText;

        /// <summary>
        /// Sum comes from the caller, so Debit and Credit below stay null.
        /// </summary>
        public decimal? Sum { get; }

        /// <summary>
        /// When no project segments are given, Project0 through Project2 are all null.
        /// </summary>
        public int? Project0 => _projectSegments?.Project0;

        public int? Project1 => _projectSegments?.Project1;

        public int? Project2 => _projectSegments?.Project2;

        public string YearId => null;

        /// <summary>
        /// Parsed from the same combined string that SerialNumber returns unchanged.
        /// </summary>
        public int? VerificationNumber => _voucher.NumberAndNumberSeries.ParseStrInfoToDocumentNo();

        public string SerialNumber => _voucher.NumberAndNumberSeries;

        public string ReferenceType => null; //Finns ingen mall för det idag då frontenden inte behöver det, det är endast intern användning av VE

        public decimal? Debit => null; // Debet och Kredit är endast då Sum saknas

        public decimal? Credit => null;

        public int? Row => _row;

        public string AccountNumber => _voucherRow.AccountNumber.ToString();

        public int? Deleted => null; //Finns ingen mall för det idag då frontenden inte behöver det, det är endast intern användning av VE

        public string Project { get; }

        /// <summary>
        /// A new Guid is built on every read, and it throws if Id is null or not in GUID format.
        /// </summary>
        public Guid? Guid => new Guid(_voucher.Id);

        /// <summary>
        /// Dim3 to Dim5 carry cost center names as passed in, not ids.
        /// </summary>
        public string Dim3 => _costCenter1Name;

        public string Dim4 => _costCenter2Name;

        public string Dim5 => _costCenter3Name;

        public string Dim6 => null; //Finns ingen kopp på detta än och nuvarande resurser returnerar inte heller detta

        public string Dim7 => null; //Finns ingen kopp på detta än och nuvarande resurser returnerar inte heller detta

        public ImportVouchersModel(IImportVouchersConfig config, Voucher voucher, VoucherRow voucherRow, decimal? sum, string projectId, int? number,
            int row, IProjectSegments projectSegments, string costCenter1Name, string costCenter2Name, string costCenter3Name)
        {
            _config = config;
            _voucher = voucher;
            _voucherRow = voucherRow;
            Sum = sum;
            Project = projectId;
            DocumentNumber = number;
            _row = row;
            _projectSegments = projectSegments;
            _costCenter1Name = costCenter1Name;
            _costCenter2Name = costCenter2Name;
            _costCenter3Name = costCenter3Name;
        }
    }
}
