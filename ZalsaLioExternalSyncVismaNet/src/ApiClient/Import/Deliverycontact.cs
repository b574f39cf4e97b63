namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds a delivery contact with a numeric contactId, name, email and first phone number.
    /// </summary>
    public class Deliverycontact {
        public int contactId { get; set; }
        public string name { get; set; }
        public string email { get; set; }
        public string phone1 { get; set; }
    }
}
