using System.Net;
using ZalsaLio.ExternalSync.VismaNet.ApiClient;

namespace ZalsaLio.ExternalSync.VismaNet.Export.SupplierInvoice
{
    public partial class SendSupplierInvoiceExport
    {
        /// <summary>
        /// The Visma.net supplier invoice with this number, looked up under the given document
        /// type and then under the paired one; null when neither has it.
        /// </summary>
        private ApiClient.Import.SupplierInvoice? Find(string documentType, string number)
        {
            foreach (var type in new[] { documentType, OtherDocumentType(documentType) })
            {
                try
                {
                    if (type != null)
                        return _steps.GetSupplierInvoice(type, number).GetAwaiter().GetResult();
                }
                catch (VismaNetApiException ex) when (ex.StatusCode == HttpStatusCode.NotFound)
                {
                }
            }

            return null;
        }
    }
}
