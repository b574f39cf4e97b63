/*
 * Maps one row of the IFS customer view from OData JSON, binding each property to its exact JSON
 * name. Value types are nullable, so a JSON null, or a field left out by $select, leaves null
 * instead of failing. Only CustomerId, Name, AssociationNo and CustomerCategory are carried into
 * an external customer.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Ifs.ApiClients.Main.Models
{
    /// <summary>
    /// A row of the CustomerInfoSet view, e,g
    /// {
    ///     "@odata.etag": "&lt;etag&gt;",
    ///     "CustomerId": "1001",
    ///     "Name": "Example Customer",
    ///     "CreationDate": "2008-03-13",
    ///     "AssociationNo": "000000-0000",
    ///     "MainRepresentative": "PrimaryContact_EXAMPLE",
    ///     "Country": "Sweden",
    ///     "CustomerCategory": "CUSTOMER"
    /// }
    /// </summary>
    public class IfsCustomerModel
    {
        /// <summary>
        /// Read from the row's OData annotation, hence the @ prefixed name.
        /// </summary>
        [JsonPropertyName("@odata.etag")]
        public string ETag { get; set; }

        /// <summary>
        /// The JSON names luname, keyref and Objgrants differ in case from their properties, so the
        /// attributes give the exact names to match.
        /// </summary>
        [JsonPropertyName("luname")]
        public string LuName { get; set; }

        [JsonPropertyName("keyref")]
        public string KeyRef { get; set; }

        [JsonPropertyName("Objgrants")]
        public string ObjGrants { get; set; }

        /// <summary>
        /// The key of the row. Delta reads filter the customer view on it, and mapping skips rows
        /// where it is blank.
        /// </summary>
        [JsonPropertyName("CustomerId")]
        public string CustomerId { get; set; }

        [JsonPropertyName("Name")]
        public string Name { get; set; }

        /// <summary>
        /// Nullable, so a row without a creation date keeps null.
        /// </summary>
        [JsonPropertyName("CreationDate")]
        public DateTime? CreationDate { get; set; }

        [JsonPropertyName("AssociationNo")]
        public string AssociationNo { get; set; }

        [JsonPropertyName("Party")]
        public string Party { get; set; }

        /// <summary>
        /// A bool? accepts JSON true, false or null.
        /// </summary>
        [JsonPropertyName("DefaultDomain")]
        public bool? DefaultDomain { get; set; }

        [JsonPropertyName("CorporateForm")]
        public string CorporateForm { get; set; }

        [JsonPropertyName("IdentifierReference")]
        public string IdentifierReference { get; set; }

        [JsonPropertyName("PictureId")]
        public decimal? PictureId { get; set; }

        [JsonPropertyName("OneTime")]
        public bool? OneTime { get; set; }

        [JsonPropertyName("B2bCustomer")]
        public bool? B2bCustomer { get; set; }

        [JsonPropertyName("CustomerTaxUsageType")]
        public string CustomerTaxUsageType { get; set; }

        [JsonPropertyName("BusinessClassification")]
        public string BusinessClassification { get; set; }

        [JsonPropertyName("DateOfRegistration")]
        public DateTime? DateOfRegistration { get; set; }

        [JsonPropertyName("MainRepresentative")]
        public string MainRepresentative { get; set; }

        [JsonPropertyName("ValidDataProcessingPurpose")]
        public bool? ValidDataProcessingPurpose { get; set; }

        [JsonPropertyName("VisibleDataSubConstColumn")]
        public string VisibleDataSubConstColumn { get; set; }

        [JsonPropertyName("CountryCode")]
        public string CountryCode { get; set; }

        [JsonPropertyName("DefaultLanguage")]
        public string DefaultLanguage { get; set; }

        [JsonPropertyName("Country")]
        public string Country { get; set; }

        [JsonPropertyName("PartyType")]
        public string PartyType { get; set; }

        [JsonPropertyName("IdentifierRefValidation")]
        public string IdentifierRefValidation { get; set; }

        [JsonPropertyName("CustomerCategory")]
        public string CustomerCategory { get; set; }
    }
}
