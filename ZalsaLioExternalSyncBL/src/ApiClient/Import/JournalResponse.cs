/*
 * Json.NET target for one journal entry, holding its ledger lines and attached document ids. All
 * date fields stay as the strings the service sends and are not parsed.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.ApiClient.Import
{
    public class JournalResponse
    {
        [JsonProperty("entryInfoBy")]
        public string EntryInfoBy { get; set; }

        [JsonProperty("entryInfoDate")]
        public string EntryInfoDate { get; set; }

        [JsonProperty("financialYearId")]
        public string FinancialYearId { get; set; }

        [JsonProperty("journalEntryDate")]
        public string JournalEntryDate { get; set; }

        /// <summary>
        /// Non-nullable int, so a missing key reads as 0 and a JSON null makes deserialization
        /// fail.
        /// </summary>
        [JsonProperty("journalEntryId")]
        public int JournalEntryId { get; set; }

        [JsonProperty("journalEntryText")]
        public string JournalEntryText { get; set; }

        [JsonProperty("journalId")]
        public string JournalId { get; set; }

        [JsonProperty("journalName")]
        public string JournalName { get; set; }

        [JsonProperty("lockingInfoBy")]
        public string LockingInfoBy { get; set; }

        [JsonProperty("lockingInfoDate")]
        public string LockingInfoDate { get; set; }

        [JsonProperty("reportDate")]
        public string ReportDate { get; set; }

        [JsonProperty("documentIds")]
        public List<string> DocumentIds { get; set; }

        /// <summary>
        /// Each element is read into LedgerEntryResponse. When the key is absent the list is null,
        /// not empty.
        /// </summary>
        [JsonProperty("ledgerEntries")]
        public List<LedgerEntryResponse> LedgerEntries { get; set; }
    }
}
