namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds an invoice address with a numeric addressId, its country as a Country1, the first
    /// address line, postal code and city.
    /// </summary>
    public class Invoiceaddress {
        public int addressId { get; set; }
        public Country1 country { get; set; }
        public string addressLine1 { get; set; }
        public string postalCode { get; set; }
        public string city { get; set; }
    }
}
