/*
 * Deserialization target for TelvaVio order properties, implementing IImportedOrderProperties.
 * Most fields bind straight from lowercase JSON keys. Two setters normalize values during
 * deserialization: an empty print-order URL is replaced with fixed placeholder text, and the first
 * hyphen is removed from the delivery organisation number.
 */
using System;
using System.Linq;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public class TelvaVioProperties : IImportedOrderProperties
    {
        [JsonProperty("deliveryobject")] 
        public string DeliveryObject { get; set; }

        private string _printOrderUrl;

        [JsonProperty("printorderurl")]
        public string PrintOrderUrl
        { 
            get => _printOrderUrl;
            // A null or empty value is replaced by the placeholder, so the getter returns non-null
            // after any set. If the property is never set, it stays null.
            set => _printOrderUrl = string.IsNullOrEmpty(value) ? "Arbetsbeskrivning saknas" : value;
        }

        [JsonProperty("pickupslotdate")] 
        public DateTime? PickupSlotDate { get; set; }
        
        [JsonProperty("orderresponsiblecellphone")]
        public string OrderResponsibleCellphone { get; set; }
        
        [JsonProperty("orderresponsibletelephone")]
        public string OrderResponsibleTelephone { get; set; }
        
        [JsonProperty("invoicereferenceid")] 
        public string InvoiceReferenceId { get; set; }
        
        [JsonProperty("invoicename")]
        public string InvoiceName { get; set; }
        
        [JsonProperty("invoiceemailname")]
        public string InvoiceEmailName { get; set; }

        [JsonProperty("externalbusinessid")] 
        public string ExternalBusinessId { get; set; }
        
        [JsonProperty("deliverycontactname")]
        public string DeliveryContactName { get; set; }

        private string _deliveryOrganisationNumber;
        
        [JsonProperty("deliveryorganisationnr")]
        public string DeliveryOrganisationNumber
        {
            get => _deliveryOrganisationNumber;
            // Only the first hyphen is removed: "556677-8899" becomes "5566778899", while
            // "12-34-56" becomes "1234-56". A null or hyphen-free value is stored unchanged.
            set => _deliveryOrganisationNumber = value != null && value.Contains('-') ? value.Remove(value.IndexOf('-'), 1) : _deliveryOrganisationNumber = value;
        }

        [JsonProperty("deliverycontactphone")]
        public string DeliveryContactPhone { get; set; }
        
        [JsonProperty("deliverycontactemail")]
        public string DeliveryContactEmail { get; set; }

        [JsonProperty("deliveryaddress")] 
        public string DeliveryAddress { get; set; } 
        
        /// <summary>
        /// F_id keeps the JSON key's underscore in its name.
        /// </summary>
        [JsonProperty("f_id")]
        public string F_id { get; set; } 
    }
}
