/*
 * REST client for the central e-supplier invoice API, built on RestApiCaller with the base URL it
 * is constructed with. Each call builds HTTP Basic credentials from SystemId and SystemHash joined
 * by a colon and sends a GET or PATCH to a path under "esupplierinvoice". GetData deserializes the
 * responses into the concrete result classes and returns them through their interfaces. The sync
 * calls GetNewInvoicesMeta once, then GetInvoiceFile and GetInvoiceXml for each invoice, and
 * finally SetProcessed.
 */
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceFileDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceMetaDtoResult;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDto;
using ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi.InvoiceXmlDtoResult;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;

namespace ZalsaLio.ExternalSync.ESupplierInvoice.MelroroCentralApi
{
    public class CentralESupplierInvoiceRepository : RestApiCaller, ICentralESupplierInvoiceRepository
    {
        /// <summary>
        /// Supplies the system ID and hash that every request uses for its credentials.
        /// </summary>
        private readonly ISystemOptions _systemOptions;


        /// <summary>
        /// baseUrl goes to RestApiCaller, which the request paths below are relative to.
        /// </summary>
        public CentralESupplierInvoiceRepository(string baseUrl, ISystemOptions systemOptions) : base(baseUrl)
        {
            _systemOptions = systemOptions;
        }
        /// <summary>
        /// Each ID is URL-encoded and sent as a repeated key; IDs "a b" and "c" give
        /// "peppolIds=a+b&amp;peppolIds=c".
        /// </summary>
        public IEnumerable<IInvoiceMetaDtoResult> GetNewInvoicesMeta(IInvoiceMetaDto dto)
        {
            string systemId = _systemOptions.SystemId;
            string systemHash = _systemOptions.SystemHash;
            // Convert the collection to (&)-separated ids
            var parameter = string.Join("&", dto.PeppolIds.Select(x => "peppolIds=" + WebUtility.UrlEncode(x)).ToArray());

            // Encode the credentials as Base64
            string encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(systemId + ":" + systemHash));

            // Send the HTTP GET request using the HeaderAuthorization class
            var request = new GetRequest("esupplierinvoice/unprocessed?" + parameter, new HeaderAuthorization("Basic", encodedCredentials));


            // Returns the deserialized list typed as IEnumerable of the metadata interface.
            return GetData<List<InvoiceMetaDtoResult.InvoiceMetaDtoResult>>(request);
        }

        /// <summary>
        /// Fetches the PDF for one invoice, using its ID in the "{id}/pdf" path.
        /// </summary>
        public IInvoiceFileDtoResult GetInvoiceFile(IInvoiceFileDto dto)
        {
            string systemId = _systemOptions.SystemId;
            string systemHash = _systemOptions.SystemHash;

            // Encode the credentials as Base64
            string encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(systemId + ":" + systemHash));

            // Send the HTTP GET request using the HeaderAuthorization class
            var request = new GetRequest(  $"esupplierinvoice/{dto.Id}/pdf", new HeaderAuthorization("Basic", encodedCredentials));


            return GetData<InvoiceFileDtoResult.InvoiceFileDtoResult>(request);
        }

        /// <summary>
        /// Fetches the XML for one invoice, using its ID in the "{id}/xml" path.
        /// </summary>
        public IInvoiceXmlDtoResult GetInvoiceXml(IInvoiceXmlDto dto)
        {
            string systemId = _systemOptions.SystemId;
            string systemHash = _systemOptions.SystemHash;

            // Encode the credentials as Base64
            string encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(systemId + ":" + systemHash));

            // Send the HTTP GET request using the HeaderAuthorization class
            var request = new GetRequest($"esupplierinvoice/{dto.Id}/xml", new HeaderAuthorization("Basic", encodedCredentials));


            return GetData<InvoiceXmlDtoResult.InvoiceXmlDtoResult>(request);
        }

        /// <summary>
        /// Returns true whenever PatchData completes without throwing; no response content is
        /// checked.
        /// </summary>
        public bool SetProcessed(int id)
        {
            string systemId = _systemOptions.SystemId;
            string systemHash = _systemOptions.SystemHash;

            // Encode the credentials as Base64
            string encodedCredentials = Convert.ToBase64String(Encoding.UTF8.GetBytes(systemId + ":" + systemHash));

            // Send the HTTP PATCH request using the HeaderAuthorization class
            PatchData(new PatchObjectRequest($"esupplierinvoice/{id}/setprocessed", new HeaderAuthorization("Basic", encodedCredentials)));

            return true;
        }
    }
}
