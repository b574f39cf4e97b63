namespace ZalsaLio.ExternalSync.Planon.ApiClient.Export
{
    /// <summary>
    /// A new order posted to Planon; the answer carries the number Planon gave it.
    /// </summary>
    public class WorkOrderRequest
    {
        public string property { get; set; }
        public string group { get; set; }
        public string description { get; set; }
        public string comment { get; set; }
        public string serviceprovider_supplier { get; set; }
        public string external_requestor { get; set; }
    }

    public class WorkOrderResponse
    {
        public string number { get; set; }
    }

    /// <summary>
    /// Body of a status change (orders/{number}/status/{start|hold|cancel|finish}).
    /// </summary>
    public class StatusRequest
    {
        public string comment { get; set; }
        public string reason { get; set; }
        public bool alert_requestor { get; set; }
    }
}
