/*
 * Builds the absolute Uri for a Planon request from a base path, optional path segments and query
 * parameters. The exporters create one Endpoint per call, set the order number and optional
 * status, and hand it to the Planon client.
 */
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.Planon.ApiClient
{
    public class Endpoint
    {
        public Endpoint(string path, string topPath)
        {
            Path = path;
            TopPath = topPath;
        }
        
        public string Path { get; set; }
        public string TopPath { get; set; }
        public DateTime? LastModified { get; set; }
        public string Type { get; set; }
        public string WorkorderNumber { get; set; }
        /// <summary>
        /// Rebuilt on every read, so it reflects the current property values and throws when Path
        /// is blank.
        /// </summary>
        public Uri AbsoluteUri => BuildUri();
        
        public string Status { get; set; }

        private Uri BuildUri()
        {
            if (string.IsNullOrWhiteSpace(Path))
            {
                throw new ConfigurationErrorsException("No URL set in configuration.");
            }

            var path = new StringBuilder();

            var queryParams = new List<string>();
            path.Append(Path);
            if (!string.IsNullOrWhiteSpace(TopPath))
            {
                path.Append("/").Append(TopPath);
            }
            if (!string.IsNullOrWhiteSpace(WorkorderNumber))
            {
                path.Append("/").Append(WorkorderNumber);
            }
            // A status segment is added only after an order number, giving
            // Path/TopPath/number/status/value.
            if (!string.IsNullOrWhiteSpace(WorkorderNumber) && !string.IsNullOrWhiteSpace(Status))
            {
                path.Append("/status/").Append(Status);
            }
            // Two hours are subtracted before formatting and the result gets a literal Z, so 10:00
            // is sent as 08:00Z; the lower bound keeps AddHours(-2) from going below
            // DateTime.MinValue.
            if (LastModified != null && LastModified > DateTime.MinValue.AddHours(2))
            {
                queryParams.Add("modified_after=" + $"{LastModified.Value.AddHours(-2):yyyy-MM-dd\\THH:mm:ss\\Z}");
            }
            if (Type != null)
            {
                queryParams.Add("type=" + Type);
            }

            var queryString = String.Join("&", queryParams);
            if (queryParams.Any())
            {
                path.Append("?").Append(queryString);
            }

            return new Uri(path.ToString());
        }
    }
}
