/*
 * Turns one invoice from the central API into the ISupplierInvoiceModel shape that the supplier
 * invoice service stores. The invoice arrives as a metadata result, with optional PDF and XML
 * results. Most members read the metadata result or the sync config each time they are accessed,
 * so they show the current state of those objects. Get-only auto-properties without an initializer
 * are never assigned, so they keep their defaults: null, zero, an empty Guid or DateTime.MinValue.
 * The sync fills ProposedAttesters, AutoProject and ReferenceSegments after construction, since
 * those are the only settable members.
 */
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ReferenceSegments;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDtoResult;
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Import
{
    public class SupplierInvoiceModel : ISupplierInvoiceModel
    {
        /// <summary>
        /// Can be null, because the constructor makes it optional; PdfDocument reads it without a
        /// null check.
        /// </summary>
        private readonly IInvoiceFileDtoResult _pdfResult;
        /// <summary>
        /// Can be null for the same reason; XmlDocument reads it without a null check.
        /// </summary>
        private readonly IInvoiceXmlDtoResult _xmlResult;
        private readonly IInvoiceMetaDtoResult _dtoResult;
        private readonly ISupplierInvoiceSyncConfig _config;
        private readonly IReferenceSegments _segments;

        /// <summary>
        /// Only the metadata result and config are needed; the file results default to null, and
        /// reading PdfDocument or XmlDocument then throws NullReferenceException.
        /// </summary>
        public SupplierInvoiceModel(IInvoiceMetaDtoResult dtoResult,
            ISupplierInvoiceSyncConfig config,
            IInvoiceFileDtoResult pdfResult = null,
            IInvoiceXmlDtoResult xmlResult = null,
            IReferenceSegments segments = null)
        {
            _config = config;
            _dtoResult = dtoResult;
            _pdfResult = pdfResult;
            _xmlResult = xmlResult;
            _segments = segments;
        }

        /// <summary>
        /// Nothing assigns this or the other get-only auto-properties, so each keeps the default
        /// value of its type.
        /// </summary>
        public int? FileSize { get; }

        public string FileName { get; }

        /// <summary>
        /// Read through on every access rather than copied, so later changes to the metadata object
        /// show up here.
        /// </summary>
        public string OcrData => _dtoResult.OcrData;

        public int? DocumentNo { get; }

        /// <summary>
        /// Every invoice built with the same config gets the same company.
        /// </summary>
        public int? Company => _config.CompanyId;

        /// <summary>
        /// Every invoice built here starts in the Imported status, whatever the central data says.
        /// </summary>
        public SupplierInvoiceStatus? Status => SupplierInvoiceStatus.Imported;

        public string InvoiceType => _dtoResult.TypeOfInvoice;

        public string SupplierNumber { get; }

        public string SupplierName => _dtoResult.SupplierName;

        public string InvoiceNumber => _dtoResult.InvoiceNumber;

        public string OrganisationNumber => _dtoResult.OrganisationNumber;

        public string CustomerNumber => _dtoResult.CustomerNumber;

        public string ProfitCentre { get; }

        public int? ConstructionVat { get; }

        public decimal? Total => _dtoResult.Total;

        public decimal? CargoFee { get; }

        public decimal? VatAmount => _dtoResult.VatAmount;

        public string CurrencyCode => _dtoResult.CurrencyCode;

        public decimal? AutoCurrencyRate { get; }

        public decimal? CurrencyRate { get; }

        public string Notes { get; }

        public string CreditNumber => _dtoResult.CreditNumber;

        public int? IignoreCheckInvnr { get; }

        public DateTime Lock { get; }

        public string InvoiceDate => _dtoResult.InvoiceDate;

        public string DueDate => _dtoResult.DueDate;

        public int? Exported { get; }

        /// <summary>
        /// Uses .Value, so reading this throws InvalidOperationException when the metadata has no
        /// Created time.
        /// </summary>
        public DateTime? Created => _dtoResult.Created.Value;

        public DateTime Modified { get; }

        public int? LockSalesman { get; }

        public int? LockSessionid { get; }

        public string ExportError { get; }

        public string AutoTypeOfInvoice { get; }

        public string AutoSupplierNumber { get; }

        public string AutoSupplierName { get; }

        public string AutoCustomerNumber { get; }

        public string AutoInvoiceNumber { get; }

        public string AutoOrganisationNumber { get; }

        public string AutoProfitCentre { get; }

        /// <summary>
        /// Null unless the project lookup in the sync finds a matching reference; the raw reference
        /// string is then stored here.
        /// </summary>
        public string AutoProject { get; set; }

        public int? AutoConstructionVat => _dtoResult.AutoConstructionVat;

        public decimal? AutoTotal { get; }

        public decimal? AutoCargoFee { get; }

        public decimal? AutoVatAmount { get; }

        public string AutoCurrencyCode { get; }

        public string AutoInvoiceDate { get; }

        public string AutoDueDate { get; }

        public string AutoCreditNumber { get; }

        public int? LineTemplate { get; }

        public int? ProcessedForTraining { get; }

        public string AutoInvoiceNumberOld { get; }

        public decimal? AutoTotalOld { get; }

        public decimal? AutoVatAmountOld { get; }

        public string AutoInvoiceDateOld { get; }

        public string AautoDueDateOld { get; }

        public string AutoOrganisationNumberOld { get; }

        public int? ExcludeForTraining { get; }

        public string ProposedAccounts { get; }

        /// <summary>
        /// Comma-separated salesman IDs, for example "4,9", filled by the sync from name matches in
        /// the XML; null when nothing set it.
        /// </summary>
        public string ProposedAttesters { get; set; }

        public string Hash { get; }

        public int? AutomaticSuggestions { get; }

        public int? Email { get; }

        public int? FraudScore { get; }

        public string AutoBgiro => _dtoResult.AutoBgiro;

        public string AutoPgiro => _dtoResult.AutoPgiro;

        public string AutoOrgnr => _dtoResult.AutoOrgNr;

        public string Qrdata { get; }

        public string Qrfields { get; }

        public int? Nextattester { get; }

        public Guid Id { get; }

        public string Comments { get; }

        public string Devoitdata { get; }

        public int? Verifystatus { get; }

        public int? Deleted { get; }

        public string DeliveryDate => _dtoResult.DeliveryDate;

        /// <summary>
        /// Status0 and Status1 both equal the creation time; these non-nullable values throw when
        /// Created is null.
        /// </summary>
        public DateTime Status0 => _dtoResult.Created.Value;

        public DateTime Status1 => _dtoResult.Created.Value;

        /// <summary>
        /// Status2 through Status90 are never set, so they read as DateTime.MinValue.
        /// </summary>
        public DateTime Status2 { get; }

        public DateTime Status3 { get; }

        public DateTime Status4 { get; }

        public DateTime Status5 { get; }

        public DateTime Status6 { get; }

        public DateTime Status7 { get; }

        public DateTime Status8 { get; }

        public DateTime Status9 { get; }

        public DateTime Status10 { get; }

        public DateTime Status90 { get; }

        public int? EdiNoteExclude { get; }

        /// <summary>
        /// Returns the byte array from the file result as IEnumerable&lt;byte&gt;; it is null if
        /// the API returned no PDF bytes.
        /// </summary>
        public IEnumerable<byte> PdfDocument => _pdfResult.Pdf;

        public IEnumerable<byte> XmlDocument => _xmlResult.Xml;

        /// <summary>
        /// Always 1 for invoices imported through this path.
        /// </summary>
        public int? EInvoice => 1;

        public string Reference => _dtoResult.Reference;

        public string OrderReference => _dtoResult.OrderReference;

        /// <summary>
        /// Comes from config Parameter2, where "0" means Project, "1" means Workorder and anything
        /// else means OrderInformation.
        /// </summary>
        public ReferenceType ReferenceType => _config.ReferenceType;

        /// <summary>
        /// Null until the sync parses a matching work order or project reference and assigns the
        /// segments.
        /// </summary>
        public IReferenceSegments ReferenceSegments { get; set; }
    }
}
