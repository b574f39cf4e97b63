/*
 * Work order fields as plain properties with no JsonProperty attributes, so JSON keys bind by
 * property name. Start, Status and Custom8 are nullable, so absent values stay null. Time is text,
 * not a TimeSpan.
 */
using System;

namespace Melroro.ApiClient.Responses
{
    public class WorkorderResponse
    {
        public int Id { get; set; }
        public DateTime? Start { get; set; }
        public string Time { get; set; }
        public string OrderMarking { get; set; }
        public string ContactPerson { get; set; }
        public string ContactPhone { get; set; }
        public string ContactEmail { get; set; }
        public string Workingsite { get; set; }
        public string Description { get; set; }
        public string ProjectNumber { get; set; }
        public string CustomText1 { get; set; }
        public string City { get; set; }
        public string Postcode { get; set; }
        public int? Status { get; set; }
        public string Comment { get; set; }
        public int? Custom8 { get; set; }
        public string Project_CustomText1 { get; set; }
    }
}
