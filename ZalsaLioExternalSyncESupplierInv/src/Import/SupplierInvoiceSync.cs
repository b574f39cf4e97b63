/*
 * Imports new e-invoices for one company from the central API into the supplier invoice service.
 * Run stops early with NoChanges when no Peppol IDs are configured or the API returns no invoices.
 * Otherwise it loads the salesmen who may attest supplier invoices once, then handles each invoice
 * in turn. For each one it fetches the PDF and XML and builds a SupplierInvoiceModel, then
 * proposes attesters by matching names in the XML. It attaches work order or project reference
 * segments depending on the configured ReferenceType, stores the invoice and marks it processed. A
 * summary is collected in _sb and logged once at the end.
 */
using System.Linq;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDto;
using System.Collections.Generic;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult;
using ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;
using ZalsaLio.Core.Types.ReferenceSegments;
using ZalsaLio.Core.Services.Workorder;
using ZalsaLio.Core.Services.Project;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.Core.Services.Salesman;
using Microsoft.Extensions.Logging;
using ZalsaLio.Core.Types.Models;
using System.Text;
using System;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.Import
{
    public class SupplierInvoiceSync: BaseExternalSync
    {
        private readonly ISupplierInvoiceService _service;
        private readonly ISupplierInvoiceSyncConfig _config;
        private readonly ICentralESupplierInvoiceRepository _centralEsupplierInvoiceRepository;
        private readonly IReferenceSegmentParserStrategy _strategy;
        private readonly IWorkorderService _workOrderService;
        private readonly IProjectService _projectService;
        private readonly ISalesmanService _salesmanService;
        private readonly ILogger<SupplierInvoiceSync> _logger;
        /// <summary>
        /// Per-run log buffer, created only once invoices exist, so it is null on runs that exit
        /// early.
        /// </summary>
        private StringBuilder _sb;

        public SupplierInvoiceSync(ISupplierInvoiceService service,
            ISupplierInvoiceSyncConfig config,
            ICentralESupplierInvoiceRepository centralEsupplierInvoiceRepository,
            IReferenceSegmentParserStrategy strategy,
            IWorkorderService workorderService,
            IProjectService projectService,
            ISalesmanService salesmanService,
            ILogger<SupplierInvoiceSync> logger)
        {
            _service = service;
            _config = config;
            _centralEsupplierInvoiceRepository = centralEsupplierInvoiceRepository;
            _strategy = strategy;
            _workOrderService = workorderService;
            _projectService = projectService;
            _salesmanService = salesmanService;
            _logger = logger;
        }
        public override IExternalSyncResult Run()
        {
            bool hasData = false;

            // Runs before the Peppol and invoice checks, so a resync still rebuilds article lines
            // even when nothing new is imported.
            if (_config.IsResync)
            {
                _service.CreateExistingSupplierInvoiceArticleLines();
            }

            // PeppolIds comes from comma-separated Parameter1 with empty entries dropped, so a
            // blank parameter ends the run here.
            if (!_config.PeppolIds.Any())
            {
                _logger.LogInformation("SupplierInvoiceSync: No Peppol IDs defined, exiting.");

                return NoChanges();
            }

            var dto = new InvoiceMetaDto(_config.PeppolIds);
            // Materialized once so that Any, Count and the loop work from a single API response.
            var invoices = _centralEsupplierInvoiceRepository.GetNewInvoicesMeta(dto).ToList();

            if (!invoices.Any())
            {
                _logger.LogInformation("SupplierInvoiceSync: No invoices from MelroroCentral, exiting.");
                return NoChanges();
            }

            _sb = new StringBuilder($"SupplierInvoiceSync:  Count:  {invoices.Count}");

            // CompanyId.Value throws InvalidOperationException when the config has no company; the
            // attester list is reused for every invoice.
            var attesters = _salesmanService.GetSalesmenWithAccessByCompanyId("attestsupplierinvoice", _config.CompanyId.Value);
            _sb.Append($"\n    Attesters Count: {attesters.Count}");

            foreach (var invoice in invoices)
            {
                _sb.Append($"\n    Invoice ID: {invoice.Id}, Number: {invoice.InvoiceNumber}");
                // Two extra API calls per invoice; their results go straight into the model, and
                // the XML result is also used for attester matching.
                var pdfResult = _centralEsupplierInvoiceRepository.GetInvoiceFile(new InvoiceFileDto(invoice.Id));

                var xmlResult = _centralEsupplierInvoiceRepository.GetInvoiceXml(new InvoiceXmlDto(invoice.Id));

                var supplierInvoice = new SupplierInvoiceModel(invoice, _config, pdfResult, xmlResult);

                // Without XML bytes or without any attesters, ProposedAttesters stays null.
                if (xmlResult?.Xml != null && attesters.Count > 0)
                {
                    supplierInvoice.ProposedAttesters = BuildProposedAttesters(xmlResult.Xml, attesters);
                }

                // Workorder uses the work order lookup; OrderInformation and Project both use the
                // project lookup below, so at most one branch runs.
                if (_config.ReferenceType == ReferenceType.Workorder)
                {
                    AddWorkOrderDataToSupplierInvoice(supplierInvoice, invoice);
                }

                if (_config.ReferenceType == ReferenceType.OrderInformation
                    || _config.ReferenceType == ReferenceType.Project)
                {
                    AddProjectDataToSupplierInvoice(supplierInvoice, invoice);
                }

                // Add comes before SetProcessed, so an invoice is marked processed only after it
                // has been stored; if Add throws, the exception leaves Run and this invoice is not
                // marked.
                _service.Add(supplierInvoice);
                _centralEsupplierInvoiceRepository.SetProcessed(invoice.Id);
                hasData = true;
            }

            _logger.LogInformation(_sb.ToString());
            // hasData becomes true as soon as one invoice has been added.
            return Completed(hasData);
        }
        /// <summary>
        /// Decodes the XML as UTF-8 and keeps, in attester list order, the ID of each salesman
        /// whose non-empty name occurs anywhere in it, ignoring case. The check at the top of the
        /// loop stops at 10 matches. If salesmen 4 and 9 match, the result is "4,9"; with no
        /// matches it is an empty string.
        /// </summary>
        private string BuildProposedAttesters(byte[] bytes, List<SalesmanModel> attesters)
        {
            var xml = Encoding.UTF8.GetString(bytes);
            var matched = new List<int>();

            foreach (var salesman in attesters)
            {
                if (matched.Count >= 10)
                {
                    break;
                }
                if (!string.IsNullOrEmpty(salesman.Name)
                    && xml.IndexOf(salesman.Name, StringComparison.OrdinalIgnoreCase) >= 0)
                {
                    matched.Add(salesman.Id);
                }
            }

            return string.Join(",", matched);
        }

        /// <summary>
        /// Leaves ReferenceSegments null when neither reference names an existing work order.
        /// </summary>
        private void AddWorkOrderDataToSupplierInvoice(SupplierInvoiceModel supplierInvoice, IInvoiceMetaDtoResult metaDtoResult)
        {
            string reference = GetOrderReference(metaDtoResult);

            if (string.IsNullOrEmpty(reference))
            {
                return;
            }

            var refSegments = GetReference(reference);
            supplierInvoice.ReferenceSegments = refSegments;
        }

        /// <summary>
        /// Tries OrderReference first and falls back to Reference; returns null when neither exists
        /// as a work order for the company.
        /// </summary>
        private string GetOrderReference(IInvoiceMetaDtoResult metaDtoResult)
        {
            // Throws ArgumentNullException when no company is configured, before any work order
            // lookup.
            if (!_config.CompanyId.HasValue)
            {
                throw new ArgumentNullException();
            }

            if (!_workOrderService.CheckIfWorkorderExists(metaDtoResult.OrderReference, _config.CompanyId.Value))
            {
                if (!_workOrderService.CheckIfWorkorderExists(metaDtoResult.Reference, _config.CompanyId.Value))
                {
                    return null;
                }

                return metaDtoResult.Reference;
            }

            return metaDtoResult.OrderReference;
        }

        /// <summary>
        /// AutoProject receives the raw matching reference, while ReferenceSegments receives its
        /// parsed form.
        /// </summary>
        private void AddProjectDataToSupplierInvoice(SupplierInvoiceModel supplierInvoice, IInvoiceMetaDtoResult metaDtoResult)
        {
            string reference = GetProjectReference(metaDtoResult);

            if (string.IsNullOrEmpty(reference))
            {
                return;
            }

            var refSegments = GetReference(reference);
            supplierInvoice.AutoProject = reference;
            supplierInvoice.ReferenceSegments = refSegments;
        }

        /// <summary>
        /// Uses the reverse order of the work order lookup: Reference first, then OrderReference;
        /// returns null when neither is an existing project.
        /// </summary>
        private string GetProjectReference(IInvoiceMetaDtoResult metaDtoResult)
        {

            if (!_projectService.CheckIfProjectExists(metaDtoResult.Reference, _config.CompanyId.Value))
            {
                if (!_projectService.CheckIfProjectExists(metaDtoResult.OrderReference, _config.CompanyId.Value))
                {
                    return null;
                }
                return metaDtoResult.OrderReference;
            }

            return metaDtoResult.Reference;
        }

        /// <summary>
        /// The parser is chosen by the configured ReferenceType.
        /// </summary>
        private IReferenceSegments GetReference(string reference)
        {
            // The TryParse success flag is ignored, so whatever the parser leaves in the out value
            // is returned even when parsing fails.
            _strategy.Create(_config.ReferenceType).TryParse(reference, out var refSegments);
            return refSegments;
        }
    }
}
