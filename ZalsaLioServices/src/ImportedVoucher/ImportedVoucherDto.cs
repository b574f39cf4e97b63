/*
 * Exposes an imported voucher model in the IImportedVoucherDto shape. Each property read is
 * forwarded to the wrapped model, without copying or converting, and a few properties are
 * published under different names.
 */
using ZalsaLio.Core.Infrastructure.ImportedVouchers;
using ZalsaLio.Core.Services.ImportedVoucher;

namespace ZalsaLio.Services.ImportedVoucher
{
    public class ImportedVoucherDto : IImportedVoucherDto
    {
        /// <summary>
        /// Read on every property access, so the DTO always reflects the model's current values
        /// rather than a snapshot taken at construction.
        /// </summary>
        private readonly IImportedVoucherModel _model;

        public ImportedVoucherDto(IImportedVoucherModel model)
        {
            _model = model;
        }

        /// <summary>
        /// Renamed on the way out: DocumentNo reads the model's DocumentNumber.
        /// </summary>
        public int? DocumentNo => _model.DocumentNumber;
        public string Type => _model.Type;
        public int? Company => _model.Company;
        public string Date => _model.Date;
        public string Info => _model.Info;
        public decimal? Sum => _model.Sum;
        public int? Project0 => _model.Project0;
        public int? Project1 => _model.Project1;

        public int? Project2 => _model.Project2;

        public string YearId => _model.YearId;

        /// <summary>
        /// Verification reads the model's numeric VerificationNumber.
        /// </summary>
        public int? Verification => _model.VerificationNumber;

        public int? Row => _model.Row;

        public string AccountNumber => _model.AccountNumber;

        public int? Deleted => _model.Deleted;

        public string Project => _model.Project;

        public System.Guid? Guid => _model.Guid;

        public string Dim3 => _model.Dim3;

        public string Dim4 => _model.Dim4;

        public string Dim5 => _model.Dim5;

        public string Dim6 => _model.Dim6;

        public string Dim7 => _model.Dim7;
        /// <summary>
        /// StrVerification reads the model's SerialNumber, not VerificationNumber.
        /// </summary>
        public string StrVerification => _model.SerialNumber;

        public string ReferenceType => _model.ReferenceType;

        public decimal? Debit => _model.Debit;

        public decimal? Credit => _model.Credit;
    }
}
