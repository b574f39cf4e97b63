/*
 * Deserialization target for the data of the gpsEntriesPaginated query: the page object holds an
 * items list, and each item carries the entry id, case number, nested case id, toll fee and
 * external id. Trips reads Entry.Trips and wraps each Trip in OsTrip.
 */
using Newtonsoft.Json;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Ordrestyring.Api
{
    public class TripsResponse
    {
        [JsonProperty("gpsEntriesPaginated")]
        public Item Entry { get; set; }

        public class Item
        {
            [JsonProperty("items")]
            public List<Trip> Trips { get; set; }
        }

        public class Trip
        {
            [JsonProperty("id")]
            public int Id { get; set; }
            
            [JsonProperty("caseNumber")]
            public string CaseNumber { get; set; }
            
            [JsonProperty("case")]
            public Case Case { get; set; }

            /// <summary>
            /// Nullable, so an entry without a toll fee deserializes as null rather than 0.
            /// </summary>
            [JsonProperty("tollFee")]
            public double? TollFee { get; set; }
            
            [JsonProperty("externalId")]
            public string ExternalId { get; set; }
        }

        public class Case
        {
            [JsonProperty("id")]
            public int Id { get; set; }
        }
    }
}
