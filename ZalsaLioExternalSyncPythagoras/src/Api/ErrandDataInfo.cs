/*
 * Describes one errand as the Pythagoras API returns it in JSON. System.Text.Json fills each
 * property by the name in its JsonPropertyName attribute. The import reads Id as the workorder's
 * external reference and as the errand to write back to, and checks ErrandValueMap against the
 * configured restrictions.
 */
using System.Text.Json.Serialization;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Pythagoras.Api
{
    public class ErrandDataInfo
    {
        [JsonPropertyName("id")]
        public int Id { get; set; }

        [JsonPropertyName("uid")]
        public string Uid { get; set; }

        [JsonPropertyName("finished")]
        public bool Finished { get; set; }

        [JsonPropertyName("typeId")]
        public int? TypeId { get; set; }

        [JsonPropertyName("typeName")]
        public string TypeName { get; set; }

        [JsonPropertyName("isInspectionType")]
        public bool? IsInspectionType { get; set; }

        [JsonPropertyName("currentPhaseTypeId")]
        public int? CurrentPhaseTypeId { get; set; }

        [JsonPropertyName("phaseName")]
        public string PhaseName { get; set; }

        [JsonPropertyName("phaseHeader")]
        public string PhaseHeader { get; set; }

        [JsonPropertyName("phaseIsBeginning")]
        public bool? PhaseIsBeginning { get; set; }

        [JsonPropertyName("readByUserInCurrentPhase")]
        public bool? ReadByUserInCurrentPhase { get; set; }

        [JsonPropertyName("created")]
        public long? Created { get; set; }

        [JsonPropertyName("createdBy")]
        public string CreatedBy { get; set; }

        [JsonPropertyName("changed")]
        public long? Changed { get; set; }

        [JsonPropertyName("changedBy")]
        public string ChangedBy { get; set; }

        [JsonPropertyName("navigationId")]
        public int? NavigationId { get; set; }

        [JsonPropertyName("navigationFolderId")]
        public int? NavigationFolderId { get; set; }

        [JsonPropertyName("buildingId")]
        public int? BuildingId { get; set; }

        /// <summary>
        /// Keyed by strings, which IsValid looks up with the trimmed keys parsed from the
        /// restriction parameters; each ErrandValue's SearchableValue is the text compared. If the
        /// JSON leaves this property out, the map stays null.
        /// </summary>
        [JsonPropertyName("errandValueMap")]
        public Dictionary<string, ErrandValue> ErrandValueMap { get; set; }

        [JsonPropertyName("useUnreadButton")]
        public bool? UseUnreadButton { get; set; }

        [JsonPropertyName("usePictureButton")]
        public bool? UsePictureButton { get; set; }
    }
}
