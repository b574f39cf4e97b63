/*
 * Response envelope holding an error code and a list of rearrangement wrappers. Message has no
 * JsonProperty, so Newtonsoft matches it by its property name.
 */
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class ImportedRearrangementResult
    {
        [JsonProperty("errorcode")]
        public string ErrorCode { get; set; }

        public IEnumerable<ImportedRearrangementDto> Message { get; set; }
        
    }
}
