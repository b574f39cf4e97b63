/*
 * Maps a project record read from the Visma.net API onto objects for Newtonsoft.Json, along with
 * the nested project manager, task, template, rate table and visibility types it contains. Some
 * properties have JsonProperty attributes to give PascalCase names. The rest keep names that match
 * the JSON, which Newtonsoft matches case-insensitively when deserializing. Project implements
 * IHasMetadata and exposes the response metadata through Metadata. Each task carries its own
 * employee list and visibility, separate from the project-level ones.
 */
using Newtonsoft.Json;
using System;

namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import
{
    public class Project : IHasMetadata
    {
        public int internalID { get; set; }

        [JsonProperty("projectId")]
        // Projektnummer
        public string ProjectId { get; set; }
        public string id { get; set; }

        [JsonProperty("customer")]
        public Customer Customer { get; set; }
        public bool hold { get; set; }
        public string status { get; set; }
        public Template template { get; set; }

        [JsonProperty("description")]
        // Projektnamn
        public string Description { get; set; }
        public int assets { get; set; }
        public int liability { get; set; }
        public int income { get; set; }
        public int expenses { get; set; }

        /// <summary>
        /// StartDate, EndDate and the billing dates are non-nullable DateTime. A date absent from
        /// the response is never assigned, so it keeps DateTime.MinValue.
        /// </summary>
        [JsonProperty("startDate")]
        public DateTime StartDate { get; set; }

        [JsonProperty("endDate")]
        public DateTime EndDate { get; set; }

        [JsonProperty("projectManager")]
        public Projectmanager ProjectManager { get; set; }
        public bool restrictEmployees { get; set; }
        public bool restrictEquipment { get; set; }
        public Visibility visibility { get; set; }
        public Defaccount defAccount { get; set; }
        public Defsub defSub { get; set; }
        public Defaccrualaccount defAccrualAccount { get; set; }
        public Defaccrualsub defAccrualSub { get; set; }
        public string billingPeriod { get; set; }
        public DateTime nextBillingDate { get; set; }
        public DateTime lastBillingDate { get; set; }
        public Customerlocation customerLocation { get; set; }
        public Allocationrule allocationRule { get; set; }
        public Billingrule billingRule { get; set; }
        public Ratetable rateTable { get; set; }
        public bool autoAllocate { get; set; }
        public bool automaticReleaseAr { get; set; }

        // Ändringsdatum
        [JsonProperty("lastModifiedDateTime")]
        public DateTime LastModifiedDateTime { get; set; }

        /// <summary>
        /// tasks and employees stay null when the response has no such arrays, so code that
        /// iterates them has to allow for null.
        /// </summary>
        public VismaTask[] tasks { get; set; }
        public Employee[] employees { get; set; }

        /// <summary>
        /// PublicId is a Guid, so when the response omits it, it stays Guid.Empty.
        /// </summary>
        [JsonProperty("publicId")]
        public Guid PublicId { get; set; }
        public bool systemTemplate { get; set; }
        public Attribute[] attributes { get; set; }
        public string errorInfo { get; set; }
        [JsonProperty("metadata")]
        public Metadata Metadata { get; set; }
    }

    /// <summary>
    /// Projectmanager has its own lowercase metadata field but does not implement IHasMetadata.
    /// </summary>
    public class Projectmanager
    {
        public string employeeUserId { get; set; }
        public int employeeId { get; set; }
        public string employeeNumber { get; set; }
        public string employeeName { get; set; }
        public string status { get; set; }
        public string department { get; set; }
        public Contact contact { get; set; }
        public Address address { get; set; }
        public DateTime lastModifiedDateTime { get; set; }
        public Employeeclass employeeClass { get; set; }
        public Branch branch { get; set; }
        public string calendarID { get; set; }
        public string employeeLogin { get; set; }
        public string[] workGroupDescription { get; set; }
        public string errorInfo { get; set; }
        public Metadata metadata { get; set; }
    }

    public class Ratetable
    {
        public string id { get; set; }
        public string description { get; set; }
    }

    /// <summary>
    /// VismaTask repeats rateTable, visibility, restrictEmployees and employees at task level. Each
    /// task therefore holds its own copy of these settings, separate from the Project fields of the
    /// same names.
    /// </summary>
    public class VismaTask
    {
        public string taskId { get; set; }
        public string description { get; set; }
        public DateTime plannedStart { get; set; }
        public DateTime plannedEnd { get; set; }
        public DateTime startDate { get; set; }
        public Ratetable rateTable { get; set; }
        public string status { get; set; }
        public bool restrictEmployees { get; set; }
        public Visibility visibility { get; set; }
        public Employee[] employees { get; set; }
    }
    public class Template
    {
        public string status { get; set; }
        public string number { get; set; }
        public string description { get; set; }
    }

    /// <summary>
    /// Ten independent boolean flags, one per visibleIn suffix. This type is shared by Project and
    /// VismaTask.
    /// </summary>
    public class Visibility
    {
        public bool visibleInGl { get; set; }
        public bool visibleInAp { get; set; }
        public bool visibleInAr { get; set; }
        public bool visibleInSo { get; set; }
        public bool visibleInPo { get; set; }
        public bool visibleInEa { get; set; }
        public bool visibleInTa { get; set; }
        public bool visibleInIn { get; set; }
        public bool visibleInCa { get; set; }
        public bool visibleInCr { get; set; }
    }
}
