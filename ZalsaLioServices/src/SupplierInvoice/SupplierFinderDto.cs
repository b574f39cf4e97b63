/*
 * Builds supplier lookup keys from an invoice model. Company passes through, the organisation
 * number is normalised, and empty giro strings become null so that blank values read as absent.
 */
using System.Text.RegularExpressions;
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.Services.SupplierInvoice;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class SupplierFinderDto : ISupplierFinderDto
    {
        private readonly ISupplierInvoiceModel _model;

        public SupplierFinderDto(ISupplierInvoiceModel model)
        {
            _model = model;
        }

        public int? Company => _model.Company;
        public string OrganisationNumber => GetOrganisationNumber(_model.AutoOrgnr);

        public string Pgiro => _model.AutoPgiro != "" ? _model.AutoPgiro : null;
        public string Bgiro => _model.AutoBgiro != "" ? _model.AutoBgiro : null;

        /// <summary>
        /// Null or empty input gives null, and a value of exactly ten characters is returned
        /// untouched even if it contains a dash. Anything else loses its non-digits and is cut to
        /// ten, e.g. "556677-8899" becomes "5566778899".
        /// </summary>
        private string GetOrganisationNumber(string orgNumber)
        {
            if (string.IsNullOrEmpty(orgNumber))
            {
                return null;
            }

            if (orgNumber.Length == 10)
            {
                return orgNumber;
            }

            orgNumber = Regex.Replace(orgNumber, "[^0-9]", string.Empty);

            if (orgNumber.Length > 10)
            {
                return orgNumber.Substring(0, 10);
            }

            return orgNumber;
        }
    }
}
