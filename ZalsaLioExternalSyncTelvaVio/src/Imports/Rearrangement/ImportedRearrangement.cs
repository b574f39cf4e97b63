/*
 * Deserialization target for one rearrangement record from TelvaVio, bound from lowercase JSON
 * keys through Newtonsoft.Json attributes. Every field is kept as a string, including dates,
 * totals and ids, so deserialization does no parsing or type checks on these values.
 * TelvaVioRearrangementDynamicMappingModel reads several of these fields when it builds a
 * workorder.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement
{
    public class ImportedRearrangement
    {
        [JsonProperty("companyname")]
        public string CompanyName { get; set; }
     
        [JsonProperty("createuser_name")]
        public string CreateuserName { get; set; }
        
        [JsonProperty("createuser_email")]
        public string CreateuserEmail { get; set; }
 
        [JsonProperty("createuser_id")]
        public string CreateuserId { get; set; }
        
        /// <summary>
        /// The date is kept as text, so any consumer that needs a date has to parse it. Malformed
        /// text does not fail deserialization.
        /// </summary>
        [JsonProperty("createdate")]
        public string CreateDate { get; set; }
        
        [JsonProperty("edituser_name")]
        public string EdituserName { get; set; }
 
        [JsonProperty("edituser_email")]
        public string EdituserEmail { get; set; }
 
        [JsonProperty("edituser_id")]
        public string EdituserId { get; set; }
        
        [JsonProperty("editdate")]
        public string EditDate { get; set; }
        
        /// <summary>
        /// The property name follows its JSON key as it stands.
        /// </summary>
        [JsonProperty("datafield_8067")]
        public string Datafield8067 { get; set; }
        
        /// <summary>
        /// Totals are strings too, so any arithmetic on them needs a numeric conversion first.
        /// </summary>
        [JsonProperty("totalsaveco")]
        public string TotalSaveCo { get; set; }
        
        [JsonProperty("totalsavecost")]
        public string TotalSaveCost { get; set; }
        
        [JsonProperty("totalarticles")]
        public string TotalArticles { get; set; }
        
        [JsonProperty("totalpiecepurchaseprice")]
        public string TotalPiecePurchasePrice { get; set; }
        
        [JsonProperty("totalprice")]
        public string TotalPrice { get; set; }
        
        /// <summary>
        /// The mapping model joins Address with CompanyName to form the workorder's working site.
        /// </summary>
        [JsonProperty("address")]
        public string Address { get; set; }
        
        /// <summary>
        /// City is copied directly into the workorder city field.
        /// </summary>
        [JsonProperty("city")]
        public string City { get; set; }
        
        /// <summary>
        /// The mapping model combines ProductDescription and OtherInformation into the workorder
        /// description.
        /// </summary>
        [JsonProperty("productdescription")]
        public string ProductDescription { get; set; }
        
        [JsonProperty("otherinformation")]
        public string OtherInformation { get; set; }
        
        /// <summary>
        /// Files arrives as a single string, not a list.
        /// </summary>
        [JsonProperty("files")]
        public string Files { get; set; }
        
        /// <summary>
        /// Each of the three contact fields feeds two targets in the mapping model: a contact field
        /// and a buyer field.
        /// </summary>
        [JsonProperty("contactperson")]
        public string ContactPerson { get; set; }
        
        [JsonProperty("contactphonenumber")]
        public string ContactPhoneNumber { get; set; }
        
        [JsonProperty("contactemail")]
        public string ContactEmail { get; set; }
        
        [JsonProperty("customerid")]
        public string CustomerId { get; set; }
        
        /// <summary>
        /// The errand date is kept as text, like the other dates.
        /// </summary>
        [JsonProperty("erranddate")]
        public string ErrandDate { get; set; }
        
        [JsonProperty("status")]
        public string Status { get; set; }
        
        [JsonProperty("comment")]
        public string Comment { get; set; }
        
        [JsonProperty("deliveryactivity")]
        public string DeliveryActivity { get; set; }
        
        [JsonProperty("deliveryobject")]
        public string DeliveryObject { get; set; }
        
        [JsonProperty("externalerrand")]
        public string ExternalErrand { get; set; }
        
        [JsonProperty("externalbusinessid")]
        public string ExternalBusinessId { get; set; }
        
        /// <summary>
        /// FId becomes the workorder's external reference. A null value gives an empty reference.
        /// </summary>
        [JsonProperty("f_id")]
        public string FId { get; set; }
        
        [JsonProperty("createdateuser")]
        public string CreateDateUser { get; set; }
        
        [JsonProperty("workgroup_id")]
        public string WorkgroupId { get; set; }
    }
}
