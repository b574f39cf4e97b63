using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    /// <summary>
    /// Every value-typed member is non-nullable, so a JSON null for PriceBuy, VatPercent, a flag,
    /// systemModifiedAt or Guid fails deserialization, while a missing key leaves the type default.
    /// HouseWorkType is a plain string, so values other than RUT, ROT and GREEN pass through
    /// unchecked.
    /// </summary>
    public class Item
    {
        /// <summary>
        /// Binds by its own name, matched case-insensitively.
        /// </summary>
        public string odataetag { get; set; }

        /// <summary>
        /// Id i BC
        /// </summary>
        [JsonProperty("str_no")]
        public string No { get; set; }

        /// <summary>
        /// Nesspris, hämtas in till Rekyl men används aldrig.
        /// </summary>
        [JsonProperty("dec_pricebuy")]
        public decimal PriceBuy { get; set; }

        /// <summary>
        /// Benämning
        /// </summary>
        [JsonProperty("str_name")]
        public string Name { get; set; }

        /// <summary>
        /// Artikelkategori
        /// </summary>
        [JsonProperty("str_item_category")]
        public string ItemCategory { get; set; }

        /// <summary>
        /// Lagerenhet i Rekyl
        /// </summary>
        [JsonProperty("str_base_unit")]
        public string BaseUnit { get; set; }

        /// <summary>
        /// Momspaket, smartmapp i Rekyl
        /// </summary>
        [JsonProperty("dec_vatpercent")]
        public decimal VatPercent { get; set; }

        /// <summary>
        /// Senast uppdaterad i BC
        /// </summary>
        [JsonProperty("systemModifiedAt")]
        public DateTime systemModifiedAt { get; set; }

        /// <summary>
        /// Hushållsarbete
        /// </summary>
        [JsonProperty("int_housework")]
        public bool HouseWork { get; set; }

        /// <summary>
        /// Inaktiv
        /// </summary>
        [JsonProperty("int_inactive")]
        public bool Inactive { get; set; }

        /// <summary>
        /// Experimentellt fält i BC, har inte lagts till i appen, kan göra att rimliga artiklar blir exkluderade
        /// </summary>
        [JsonProperty("no_export")]
        public bool NoExport { get; set; }

        /// <summary>
        /// Typ av hushållsarbete (RUT, ROT eller GREEN)
        /// </summary>
        [JsonProperty("str_houseworktype")]
        public string HouseWorkType { get; set; }

        /// <summary>
        /// SystemId
        /// </summary>
        [JsonProperty("guid_id")]
        public Guid Guid { get; set; }
    }
}
