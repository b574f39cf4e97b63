/*
 * Downloads the Svensk Handel warning list as CSV text over an HTTP GET and returns the whole
 * response body as one string.
 */
using System;
using System.IO;
using System.Net;
using ZalsaLio.ExternalSync.SupplierFraud.Interfaces;

namespace ZalsaLio.ExternalSync.SupplierFraud.DataReaders
{
    public class SvenskHandelVarningslistanDataReader : IDataReader
    {
        /// <summary>
        /// Built once, when the class is first used, and shared by every call and by the error
        /// message.
        /// </summary>
        private static readonly string URL = ZalsaLio.Core.Types.OutsideHost.Url("https://www.svenskhandel.se/sakerhetscenter/varningslistan/getcsv/?sortOrder=latest");
        public string GetString()
        {
            try
            {
                // Only a WebException is rewrapped here, with the URL and the full exception text.
                // Other errors propagate unchanged.
                var request = (HttpWebRequest) WebRequest.Create(URL);
                // HttpWebRequest also throws WebException for error status codes, so those reach
                // the catch below.
                var response = (HttpWebResponse) request.GetResponse();

                using (var responseStream = response.GetResponseStream())
                    return new StreamReader(responseStream).ReadToEnd();
            }
            catch (WebException e)
            {
                // The caught exception appears only as text in the message, not as an inner
                // exception.
                throw new Exception($"SupplierFraudSync: Cannot access file from Svensk Handel ({URL}. Exception: {e}");
            }
        }
    }
}
