/*
 * Writes Business Central document numbers back onto invoices exported earlier and uploads their
 * files as attachments. Run loads the company's pending read-backs and passes each one to both
 * updaters, and ObjectType decides which of them acts. An updater lists recently modified
 * invoices, picks the newest one linked to the read-back id and stores its document number. It
 * then uploads attachments to UploadUrl, and only after that marks the read-back completed. An
 * exception for one read-back is logged, and the loop moves on.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Services.PreInvoice;
using ZalsaLio.Core.Services.SupplierInvoice;
using ZalsaLio.Core.Services.Attachment;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.SharedKernel.Odata.Filters;
using ZalsaLio.Core.Types.__ExternalSync;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Export;
using ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import;
using System.Xml.Linq;

namespace ZalsaLio.ExternalSync.BusinessCentral.Import.ReadBackId;

public class ImportReadBackId : BaseExternalSync
{
    private readonly ImportReadBackIdConfig _config;
    private readonly IBusinessCentralApiClient _client;
    private readonly IExternalSyncService _externalSyncService;
    private readonly IPreInvoiceService _preInvoiceService;
    private readonly ISupplierInvoiceService _supplierInvoiceService;
    private readonly IAttachmentService _attachmentService;

    public ImportReadBackId(
        ImportReadBackIdConfig config,
        IBusinessCentralApiClient client,
        IExternalSyncService externalSyncService,
        IPreInvoiceService preInvoiceService, 
        ISupplierInvoiceService supplierInvoiceService, 
        IAttachmentService attachmentService)
    {
        _config = config;
        _client = client;
        _externalSyncService = externalSyncService;
        _preInvoiceService = preInvoiceService;
        _supplierInvoiceService = supplierInvoiceService;
        _attachmentService = attachmentService;
    }

    public override IExternalSyncResult Run()
    {
        var fetch = _externalSyncService.GetReadBacks(_config.CompanyId);

        var anyChange = false;
        foreach (var draft in fetch)
        {
            // Errors are caught per draft, so one bad invoice does not stop the rest; the error
            // model records the draft together with the exception.
            try
            {
                if (ImportedInvoiceUpdated(draft))
                {
                    anyChange = true;
                }
                
                if (ImportedSupplierInvoiceUpdated(draft))
                {
                    anyChange = true;
                }
            }
            catch (Exception ex)
            {
                _externalSyncService.Error(new ExternalSyncReadBackIdErrorModel(draft, ex));
            }
        }

        return Completed(anyChange);
    }
    
    private bool ImportedInvoiceUpdated(ExternalSyncReadBack draft)
    {
        // Only invoice read-backs with a creation time are handled here. ObjectType can match just
        // one updater, so the other returns false.
        if (draft.ObjectType != ExternalSyncObjectType.Invoice || draft.Created == null) return false;

        // Normal runs look back 24 hours before FetchFrom, so a FetchFrom of 12:00 starts at 12:00
        // the day before. A resync starts from the draft's creation time.
        var fetchFrom = !_config.Resync ? _config.FetchFrom.AddDays(-1) : draft.Created.Value;
        
        var endpoint = new Endpoint(_config.Url, "salesInvoices")
        {
            OdataFilter = new ODataFilter<SalesInvoice>(DateGreaterThan<SalesInvoice>.Value(a => a.systemModifiedAt, fetchFrom.ToUniversalTime())).Build()
        };

        // A kept invoice needs a document number and a PreInvoiceId equal to the read-back id's
        // text. When several match, the one with the latest systemModifiedAt wins.
        var salesInvoice = _client.List<SalesInvoice>(endpoint).Result
            .Where(response => !string.IsNullOrEmpty(response.DocumentNumber) && !string.IsNullOrEmpty(response.DraftId.ToString()) && response.PreInvoiceId == draft.ReadBackId.ToString())
            .OrderByDescending(t => t.systemModifiedAt).FirstOrDefault();

        // With no matching invoice, nothing is written and the read-back is not marked completed.
        if (salesInvoice == null) return false;

        // The document number is stored before any upload, so a failed upload leaves the number
        // written but the read-back not completed.
        var updateInvoiceDocumentNumberModel = new UpdateInvoiceDocumentNumberModel(salesInvoice);
        _preInvoiceService.UpdateDocumentNumber(updateInvoiceDocumentNumberModel);

        // The sync data lists the supplier invoice ids and attachment ids whose files go onto this
        // sales invoice.
        var syncData = _externalSyncService.GetData(draft.ExternalSyncId);

        endpoint = new Endpoint(_config.UploadUrl, "attachments");

        foreach (var supplierInvoiceId in GetSupplierInvoiceIds(syncData))
        {
            var supplierInvoice = _supplierInvoiceService.Get(supplierInvoiceId);
            var blob = _supplierInvoiceService.GetBlob(supplierInvoiceId);

            var attachment = MapToAttachment(salesInvoice, supplierInvoice.SupplierName, supplierInvoice.InvoiceNumber, blob);

            // The first failed upload returns false at once, so the remaining files are skipped
            // and ReadBackCompleted is never reached.
            if (!_client.UploadAttachment(endpoint, attachment).Result)
            {
                return false;
            }
        }

        foreach (var attachmentId in GetAttachmentIds(syncData))
        {
            var attachment = _attachmentService.Get(attachmentId);
            // An attachment without a file name gets one from its id, so id 7 becomes
            // Attachment7.pdf.
            var data = MapToAttachment(salesInvoice, attachment.FileName ?? $"Attachment{attachmentId}.pdf", attachment.Blob);
            if (!_client.UploadAttachment(endpoint, data).Result)
            {
                return false;
            }
        }
        
        _externalSyncService.ReadBackCompleted(draft.ExternalSyncId);
        return true;
    }
    
    /// <summary>
    /// Yields each direct child named elementName whose value parses as an int, so the values "12"
    /// and "x" give just 12. Evaluation is lazy and runs as the caller loops.
    /// </summary>
    private static IEnumerable<int> GetSyncDataIds(XElement syncData, string elementName)
    {
        foreach (var element in syncData.Elements(elementName))
        {
            if (int.TryParse(element.Value, out var parsedValue))
            {
                yield return parsedValue;
            }
        }
    }
    
    private static IEnumerable<int> GetSupplierInvoiceIds(XElement syncData)
    {
        return GetSyncDataIds(syncData, "int_supplierinvoice_included_id");
    }
    
    private static IEnumerable<int> GetAttachmentIds(XElement syncData)
    {
        return GetSyncDataIds(syncData, "int_attachment");
    }
    
    /// <summary>
    /// Same flow as ImportedInvoiceUpdated, but for supplier invoice read-backs. It matches on
    /// SupplierInvoiceId and uploads one file, the supplier invoice's own blob.
    /// </summary>
    private bool ImportedSupplierInvoiceUpdated(ExternalSyncReadBack draft)
    {
        if (draft.ObjectType != ExternalSyncObjectType.SupplierInvoice || draft.Created == null) return false;

        var fetchFrom = !_config.Resync ? _config.FetchFrom.AddDays(-1) : draft.Created.Value;
        
        var endpoint = new Endpoint(_config.Url, "purchaseInvoices")
        {
            OdataFilter = new ODataFilter<PurchaseInvoice>(DateGreaterThan<PurchaseInvoice>.Value(a => a.systemModifiedAt, fetchFrom.ToUniversalTime())).Build()
        };

        var supplierInvoice = _client.List<PurchaseInvoice>(endpoint).Result
            .Where(x => !string.IsNullOrEmpty(x.DocumentNumber))
            .Where(x => !string.IsNullOrEmpty(x.DraftId.ToString()))
            .Where(i => i.SupplierInvoiceId == draft.ReadBackId.ToString())
            .OrderByDescending(t => t.systemModifiedAt)
            .FirstOrDefault();
        
        if (supplierInvoice == null) return false;
        
        var updateSupplierInvoiceDocumentNumberModel = new UpdateSupplierInvoiceDocumentNumberModel(supplierInvoice);
        // int.Parse in the model throws on a non-numeric id or document number, and Run catches
        // and logs that.
        _supplierInvoiceService.UpdateDocumentNumber(updateSupplierInvoiceDocumentNumberModel);

        var blob = _supplierInvoiceService.GetBlob(updateSupplierInvoiceDocumentNumberModel.SupplierInvoiceId);
        // SetInvoiceType can throw here for an unknown type, after the document number has already
        // been stored.
        var attachment = MapToAttachment(supplierInvoice, blob);
        endpoint = new Endpoint(_config.UploadUrl, "attachments");
        
        if (!_client.UploadAttachment(endpoint, attachment).Result)
        {
            return false;
        }
        
        _externalSyncService.ReadBackCompleted(draft.ExternalSyncId);
        return true;
    }
    
    /// <summary>
    /// Attaches a supplier invoice's file to the sales invoice with this DraftId. The name is the
    /// supplier name, a space and the invoice number, so "Name" and "1001" give "Name 1001.pdf",
    /// which then goes through NormalizeToAscii.
    /// </summary>
    private static Attachment MapToAttachment(
        SalesInvoice salesInvoice,
        string supplierName,
        string invoiceNumber,
        byte[] blob)
    {
        return new Attachment
        {
            Request = new AttachmentRequest
            {
                ParentId = $"{salesInvoice.DraftId}",
                FileName = (supplierName + " " + invoiceNumber + ".pdf").NormalizeToAscii(),
                ParentType = "Sales Invoice",
            },
            Blob = blob
        };
    }
    
    /// <summary>
    /// Used for stored attachments, and takes a file name that is already built.
    /// </summary>
    private static Attachment MapToAttachment(
        SalesInvoice salesInvoice,
        string fileName,
        byte[] blob)
    {
        return new Attachment
        {
            Request = new AttachmentRequest
            {
                ParentId = $"{salesInvoice.DraftId}",
                FileName = fileName.NormalizeToAscii(),
                ParentType = "Sales Invoice",
            },
            Blob = blob
        };
    }
    
    /// <summary>
    /// Attaches to the purchase document with this DraftId. The file name is supplierinvoice plus
    /// the document number, so 1001 gives supplierinvoice1001.pdf.
    /// </summary>
    private static Attachment MapToAttachment(
        PurchaseInvoice purchaseInvoice,
        byte[] blob)
    {
        return new Attachment
        {
            Request = new AttachmentRequest
            {
                ParentId = $"{purchaseInvoice.DraftId}",
                FileName = $"supplierinvoice{purchaseInvoice.DocumentNumber}.pdf".NormalizeToAscii(),
                ParentType = SetInvoiceType(purchaseInvoice.str_supplierinvoicetype)
            },
            Blob = blob
        };
    }
    
    /// <summary>
    /// Maps the three credit memo spellings to Purchase Credit Memo and the two invoice spellings
    /// to Purchase Invoice. Any other value, null included, throws, and Run logs that as an error
    /// for the read-back.
    /// </summary>
    private static string SetInvoiceType(string type)
    { 
        switch (type)
        {
            case "Credit Memo":
            case "Kreditnota":
            case "Credit_x0020_Memo":
                return "Purchase Credit Memo";
            case "Invoice":
            case "Faktura":
                return "Purchase Invoice";
        }
        
        throw new Exception("Invalid invoice type");
    }
}
