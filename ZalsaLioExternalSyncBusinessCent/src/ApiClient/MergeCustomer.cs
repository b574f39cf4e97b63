/*
 * Carries the old and new customer guids as JSON customerGuidOld and customerGuidNew for a
 * customer merge request.
 */
namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient
{
    using Newtonsoft.Json;
    using System;

    public class MergeCustomer
    {
        [JsonProperty("customerGuidOld")]
        public Guid CustomerGuidOld { get; set; }

        [JsonProperty("customerGuidNew")]
        public Guid CustomerGuidNew { get; set; }
    }
}
