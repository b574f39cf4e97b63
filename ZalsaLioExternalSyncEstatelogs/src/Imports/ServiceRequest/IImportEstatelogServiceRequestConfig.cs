/*
 * Settings an import needs to reach the remote API and place fetched requests; unlike the export
 * config, its fetch start cannot be null.
 */
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Imports.ServiceRequest
{
    public interface IImportEstatelogServiceRequestConfig
    {
        public string BaseUrl { get; }
        public string Token { get; }
        public string DefaultProject { get; }
        public int CompanyId { get; }
        public DateTime FetchFrom { get; }
        public string ExternalSystem { get; }
    }
}
