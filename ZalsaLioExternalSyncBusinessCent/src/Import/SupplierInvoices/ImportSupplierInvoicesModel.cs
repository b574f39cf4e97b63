/*
 * Turns one Business Central purchase invoice, together with its already-parsed project segments,
 * into the imported supplier-invoice shape. The invoice type is reduced to a one-letter code and
 * the document number to an integer.
 */
using ZalsaLio.Core.Services.ImportedSupplierInvoice;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System;
using System.Text.RegularExpressions;
using System.Linq;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.SupplierInvoices
{
    internal class ImportSupplierInvoicesModel : IImportedSupplierInvoiceModel
    {
        private readonly ImportSupplierInvoicesConfig _config;
        private readonly PurchaseInvoice _invoice;
        private readonly IProjectSegments _projectSegments;
        public ImportSupplierInvoicesModel(ImportSupplierInvoicesConfig config, PurchaseInvoice invoice, IProjectSegments projectSegments)
        {
            _config = config;
            _invoice = invoice;
            _projectSegments = projectSegments;
        }

        public int? Project0 => _projectSegments.Project0;
        public int? Project1 => _projectSegments.Project1;
        public int? Project2 => _projectSegments.Project2;
        public int? DocumentNo => ParseDocumentNumber(_invoice.DocumentNumber);
        public int? CompanyId => _config.CompanyId;
        public DateTime? InvoiceDate => _invoice.InvoiceDate;
        public string? SupplierName => _invoice.SupplierName;
        public string SupplierInvoiceType => SetInvoiceType(_invoice.str_supplierinvoicetype);
        public decimal? Sum => _invoice.Sum;
        public string? SupplierInvoiceNo => _invoice.SupplierInvoiceNumber;

        public int? NoDelete => null;

        public string? Paid => null;

        /// <summary>
        /// Total and InvoiceTotal both read InvoiceTotal from the invoice.
        /// </summary>
        public decimal? Total => _invoice.InvoiceTotal;

        public decimal? InvoiceTotal => _invoice.InvoiceTotal;

        public string? Project => _invoice.Project;

        public Guid? Guid => _invoice.RowId;

        private static string SetInvoiceType(string? type)
        {
            // The three credit-memo spellings give "K" and the two invoice spellings give "F".
            // Anything else, null included, gives an empty string.
            return type switch
            {
                "Credit_x0020_Memo" or "Kreditnota" or "Credit Memo" => "K",
                "Faktura" or "Invoice" => "F",
                _ => "",
            };
        }

        /// <summary>
        /// Takes the first run of digits, so "PI-00123" matches "00123" and returns 123. Text with
        /// no digit returns 0, and a digit run too large for int makes int.Parse throw
        /// OverflowException.
        /// </summary>
        private static int? ParseDocumentNumber(string documentNumber)
        {
            if (!documentNumber.Any(char.IsDigit))
                return 0;
            return int.Parse(Regex.Match(documentNumber, @"\d+").Value);
        }
    }
}
