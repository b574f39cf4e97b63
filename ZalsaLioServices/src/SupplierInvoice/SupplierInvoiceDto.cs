/*
 * Builds the supplier invoice record that the repository receives on insert. It draws on three
 * sources: the invoice model for nearly all fields, parsed reference segments for the project and
 * work order numbers, and an optional matched supplier for supplier number and name. Properties
 * are computed on every read rather than copied, so the record reflects the model's values at the
 * moment the repository reads them. SupplierInvoiceService.Add creates it from the model's own
 * ReferenceSegments and the result of the supplier lookup.
 */
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.Infrastructure.SupplierInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Types.ProjectSegments;
using ZalsaLio.Core.Types.ReferenceSegments;
using System;
using System.Collections.Generic;

namespace ZalsaLio.Services.SupplierInvoice
{
    public class SupplierInvoiceDto : ISupplierInvoiceDto
    {
        /// <summary>
        /// Source of every field not taken from segments or supplier. It must be non-null, because
        /// those getters dereference it without a check.
        /// </summary>
        private readonly ISupplierInvoiceModel _model;
        /// <summary>
        /// May be null: Project0 through Project2 and Workorder all use null-conditional access and
        /// yield null in that case.
        /// </summary>
        private readonly IReferenceSegments _segments;
        /// <summary>
        /// Optional constructor argument that defaults to null. When it is null, SupplierNumber and
        /// SupplierName fall back to empty strings.
        /// </summary>
        private readonly ISupplierDtoResult _supplierDtoResult;

        public int? FileSize { get => this._model.FileSize; }

        public string FileName { get => this._model.FileName; }

        public string OcrData { get => this._model.OcrData; }

        public int? DocumentNo { get => this._model.DocumentNo; }

        public int? Company { get => this._model.Company; }

        public SupplierInvoiceStatus? Status { get => this._model.Status; }

        public string InvoiceType { get => this._model.InvoiceType; }

        /// <summary>
        /// Unlike the model-backed strings, which pass null through, this never returns null. With
        /// no supplier, or with a supplier whose number is null, the result is "".
        /// </summary>
        public string SupplierNumber => this._supplierDtoResult?.SupplierNumber ?? "";

        public string SupplierName => this._supplierDtoResult?.SupplierName ?? "";

        public string InvoiceNumber { get => this._model.InvoiceNumber; }

        public string OrganisationNumber { get => this._model.OrganisationNumber; }

        public string ProfitCentre { get => this._model.ProfitCentre; }

        public int? ConstructionVat { get => this._model.ConstructionVat; }

        public decimal? Total { get => this._model.Total; }

        public decimal? CargoFee { get => this._model.CargoFee; }

        public decimal? VatAmount { get => this._model.VatAmount; }

        public string CurrencyCode { get => this._model.CurrencyCode; }

        public decimal? AutoCurrencyRate { get => this._model.AutoCurrencyRate; }

        public decimal? CurrencyRate { get => this._model.CurrencyRate; }

        public string Notes { get => this._model.Notes; }

        public string CreditNumber { get => this._model.CreditNumber; }

        public int? IignoreCheckInvnr { get => this._model.IignoreCheckInvnr; }

        public DateTime Lock { get => this._model.Lock; }

        /// <summary>
        /// An explicit cast succeeds for null and for any object implementing IProjectSegments. For
        /// example, null segments make Project0 null. A non-null segments object that does not
        /// implement IProjectSegments throws InvalidCastException when these three properties are
        /// read.
        /// </summary>
        public int? Project0 => ((IProjectSegments)this._segments)?.Project0;

        public int? Project1 => ((IProjectSegments)this._segments)?.Project1;

        public int? Project2 => ((IProjectSegments)this._segments)?.Project2;

        public string InvoiceDate { get => this._model.InvoiceDate; }

        public string DueDate { get => this._model.DueDate; }

        public int? Exported { get => this._model.Exported; }

        /// <summary>
        /// Narrows the model's nullable Created to a plain DateTime through .Value. Reading this
        /// when the model has no creation time throws InvalidOperationException.
        /// </summary>
        public DateTime Created { get => this._model.Created.Value; }

        public DateTime Modified { get => this._model.Modified; }

        public int? LockSalesman { get => this._model.LockSalesman; }

        public int? LockSessionid { get => this._model.LockSessionid; }

        public string ExportError { get => this._model.ExportError; }

        /// <summary>
        /// The Auto-prefixed members are forwarded alongside their plain counterparts such as
        /// InvoiceNumber and Total. This class does not reconcile them or choose between them.
        /// </summary>
        public string AutoTypeOfInvoice { get => this._model.AutoTypeOfInvoice; }

        public string AutoSupplierNumber { get => this._model.AutoSupplierNumber; }

        public string AutoSupplierName { get => this._model.AutoSupplierName; }

        public string AutoCustomerNumber { get => this._model.AutoCustomerNumber; }

        public string AutoInvoiceNumber { get => this._model.AutoInvoiceNumber; }

        public string AutoOrganisationNumber { get => this._model.AutoOrganisationNumber; }

        public string AutoProfitCentre { get => this._model.AutoProfitCentre; }

        public string AutoProject { get => this._model.AutoProject; }

        public int? AutoConstructionVat { get => this._model.AutoConstructionVat; }

        public decimal? AutoTotal { get => this._model.AutoTotal; }

        public decimal? AutoCargoFee { get => this._model.AutoCargoFee; }

        public decimal? AutoVatAmount { get => this._model.AutoVatAmount; }

        public string AutoCurrencyCode { get => this._model.AutoCurrencyCode; }

        public string AutoInvoiceDate { get => this._model.AutoInvoiceDate; }

        public string AutoDueDate { get => this._model.AutoDueDate; }

        public string AutoCreditNumber { get => this._model.AutoCreditNumber; }

        public int? LineTemplate { get => this._model.LineTemplate; }

        public int? ProcessedForTraining { get => this._model.ProcessedForTraining; }

        public string AutoInvoiceNumberOld { get => this._model.AutoInvoiceNumberOld; }

        public decimal? AutoTotalOld { get => this._model.AutoTotalOld; }

        public decimal? AutoVatAmountOld { get => this._model.AutoVatAmountOld; }

        public string AutoInvoiceDateOld { get => this._model.AutoInvoiceDateOld; }

        public string AautoDueDateOld { get => this._model.AautoDueDateOld; }

        public string AutoOrganisationNumberOld { get => this._model.AutoOrganisationNumberOld; }

        public int? ExcludeForTraining { get => this._model.ExcludeForTraining; }

        public string ProposedAccounts { get => this._model.ProposedAccounts; }

        public string ProposedAttesters { get => this._model.ProposedAttesters; }

        public string Hash { get => this._model.Hash; }

        public int? AutomaticSuggestions { get => this._model.AutomaticSuggestions; }

        public int? Email { get => this._model.Email; }

        public int? FraudScore { get => this._model.FraudScore; }

        public string AutoBgiro { get => this._model.AutoBgiro; }

        public string AutoPgiro { get => this._model.AutoPgiro; }

        public string AutoOrgnr { get => this._model.AutoOrgnr; }

        public string Qrdata { get => this._model.Qrdata; }

        public string Qrfields { get => this._model.Qrfields; }

        public int? Nextattester { get => this._model.Nextattester; }

        public Guid Id { get => this._model.Id; }

        public string Comments { get => this._model.Comments; }

        public string Devoitdata { get => this._model.Devoitdata; }

        public int? Verifystatus { get => this._model.Verifystatus; }

        public int? Deleted { get => this._model.Deleted; }

        public string DeliveryDate { get => this._model.DeliveryDate; }

        /// <summary>
        /// Read from IReferenceSegments directly with no cast, so any segments object can supply
        /// it. Null segments give null.
        /// </summary>
        public int? Workorder => this._segments?.WorkorderId;

        /// <summary>
        /// Status0 through Status90 are non-nullable timestamps taken straight from the model. This
        /// differs from ProjectModelResult, where the StatusN values are nullable.
        /// </summary>
        public DateTime Status0 { get => this._model.Status0; }

        public DateTime Status1 { get => this._model.Status1; }

        public DateTime Status2 { get => this._model.Status2; }

        public DateTime Status3 { get => this._model.Status3; }

        public DateTime Status4 { get => this._model.Status4; }

        public DateTime Status5 { get => this._model.Status5; }

        public DateTime Status6 { get => this._model.Status6; }

        public DateTime Status7 { get => this._model.Status7; }

        public DateTime Status8 { get => this._model.Status8; }

        public DateTime Status9 { get => this._model.Status9; }

        public DateTime Status10 { get => this._model.Status10; }

        public DateTime Status90 { get => this._model.Status90; }

        public int? EdiNoteExclude { get => this._model.EdiNoteExclude; }

        /// <summary>
        /// The document content is typed as IEnumerable&lt;byte&gt; and passed through without
        /// being buffered or enumerated here.
        /// </summary>
        public IEnumerable<byte> PdfDocument { get => this._model.PdfDocument; }

        public IEnumerable<byte> XmlDocument { get => this._model.XmlDocument; }

        public int? EInvoice { get => this._model.EInvoice; }

        /// <summary>
        /// Only stores the three references. Model and segments are required positionally, but
        /// nothing checks them for null.
        /// </summary>
        public SupplierInvoiceDto(ISupplierInvoiceModel model, IReferenceSegments segments, ISupplierDtoResult supplierDtoResult = null)
        {
            this._model = model;
            this._segments = segments;
            this._supplierDtoResult = supplierDtoResult;
        }
    }
}
