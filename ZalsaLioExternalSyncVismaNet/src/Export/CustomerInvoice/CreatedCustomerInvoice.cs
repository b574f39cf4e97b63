/*
 * Holds the result of a created customer invoice: the request that was sent and the document
 * number that came back. DebugData renders the request as indented JSON followed by that number.
 * ReadBackId exposes the number, and the other two ids are always null.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.ExternalSync.VismaNet.ApiClient.Export;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.Export.CustomerInvoice
{
    public class CreatedCustomerInvoice : IExternalSyncExportResult
    {
        private readonly CustomerInvoiceRequest _sent;
        private readonly int _customerInvoiceNumber;

        public CreatedCustomerInvoice(CustomerInvoiceRequest sent, int customerInvoiceNumber)
        {
            _sent = sent;
            _customerInvoiceNumber = customerInvoiceNumber;
        }

        public string DebugData =>
            $"SENT:{Environment.NewLine}{JsonConvert.SerializeObject(_sent, Formatting.Indented)}{Environment.NewLine}{Environment.NewLine}RECEIVED:{Environment.NewLine}Customer invoice number: {_customerInvoiceNumber}";

        public int? ReadBackId => _customerInvoiceNumber;

        public Guid? GuidId => null;

        public string UpdateId => null;
    }
}
