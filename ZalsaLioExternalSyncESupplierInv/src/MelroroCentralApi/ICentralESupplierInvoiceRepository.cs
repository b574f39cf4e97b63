/*
 * Defines how supplier invoices are read from a remote source: a metadata query returning many
 * results, per-invoice PDF and XML fetches by integer id, and marking an invoice processed.
 * Repositories are created through a factory that takes a base URL.
 */
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDtoResult;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi
{
    public interface ICentralESupplierInvoiceRepository
    {
        IEnumerable<IInvoiceMetaDtoResult> GetNewInvoicesMeta(IInvoiceMetaDto dto);
        IInvoiceFileDtoResult GetInvoiceFile(IInvoiceFileDto dto);
        IInvoiceXmlDtoResult GetInvoiceXml(IInvoiceXmlDto dto);
        /// <summary>
        /// Reports the outcome only as a bool, so callers must check it themselves.
        /// </summary>
        bool SetProcessed(int id);
    }

    public interface ICentralESupplierInvoiceRepositoryFactory
    {
        /// <summary>
        /// The base URL is passed on each call, so one factory can create repositories for
        /// different endpoints.
        /// </summary>
        ICentralESupplierInvoiceRepository Create(string baseUrl);
    }
}
