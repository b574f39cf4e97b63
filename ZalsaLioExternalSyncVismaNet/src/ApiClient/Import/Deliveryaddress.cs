namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a delivery address with a numeric addressId, its country as a Country2, the first
    /// address line, postal code and city.
    /// </summary>
    public class Deliveryaddress {
        public int addressId { get; set; }
        public Country2 country { get; set; }
        public string addressLine1 { get; set; }
        public string postalCode { get; set; }
        public string city { get; set; }
    }
}
