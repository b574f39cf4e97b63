/*
 * Holds a price list's number, name, modification stamp and id as read from the Business Central
 * API; systemModifiedAt stays a string here rather than a DateTime.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class PriceList
    {
        public string odataetag { get; set; }

        [JsonProperty("str_no")] public string Number { get; set; }

        [JsonProperty("str_name")] public string Name { get; set; }

        [JsonProperty("systemModifiedAt")] public string systemModifiedAt { get; set; }
        [JsonProperty("guid_id")] public Guid Guid { get; set; }
    }

}
