namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    using System;
    /// <summary>
    /// Wraps a payment date. It is non-nullable, so a missing key gives DateTime.MinValue.
    /// </summary>
    public class Financialdetails {
        public DateTime paymentDate { get; set; }
    }
}
