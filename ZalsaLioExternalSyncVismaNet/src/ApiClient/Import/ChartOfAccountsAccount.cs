/*
 * Maps one chart-of-accounts entry, binding accountCD, active and description to Pascal-case
 * properties while other members keep their JSON names. Non-nullable bool and DateTime members
 * stay false and DateTime.MinValue when the JSON lacks them.
 */
using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class ChartOfAccountsAccount
    {
        public int accountID { get; set; }
        
        [JsonProperty("accountCD")]
        public string AccountCode { get; set; }
        public string accountClass { get; set; }
        public string type { get; set; }
        
        [JsonProperty("active")]
        public bool Active { get; set; }
        
        [JsonProperty("description")]
        public string Description { get; set; }
        public bool useDefaultSub { get; set; }
        public string postOption { get; set; }
        public bool cashAccount { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public string currency { get; set; }
        public string accountGroupCD { get; set; }
        public string taxCategory { get; set; }
    }
}
