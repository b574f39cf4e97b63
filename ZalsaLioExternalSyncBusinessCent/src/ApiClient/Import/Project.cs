/*
 * Holds one project record as returned by the Business Central API, bound by Json.NET to the
 * JsonProperty key names; the beginning and end dates remain strings while systemModifiedAt is
 * parsed into a DateTime.
 */
using System;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.BusinessCentral.ApiClient.Import
{
    public class Project
    {
        // This class represents a project object in Business Central
        //"@odata.context":"http://192.168.3.177:7130/BC210/api/Melroro/BC/v1.0a8/$metadata%23rekylprojects(str_code_of_project,str_name)/$entity",
        //"@odata.etag":"W/\"JzQ7OENGRUJGQUExRjcxNTRBRDtyUDovQUE9PSc7Jw==\"",
        public string odatacontext { get; set; }
        /// <summary>
        /// odatacontext and odataetag carry no JsonProperty, so they bind only to keys with those
        /// names, matched case-insensitively.
        /// </summary>
        public string odataetag { get; set; }

        //"str_name":"AB (nimi) Kauppaoikeustesti (Projekti) lisätty ot-rajapinnalla",
        [JsonProperty("str_name")] public string Name { get; set; }

        //    "str_customer_number":"20290",
        [JsonProperty("str_customer_number")] public string CustomerNumber { get; set; }

        //    "str_code_of_project":"TEST001",
        [JsonProperty("str_code_of_project")] public string ProjectNumber { get; set; }

        //    "str_date_of_beginning":"2023-08-21",
        [JsonProperty("str_date_of_beginning")] public string DateOfBeginning { get; set; }

        //    "str_date_of_end":"2023-09-14",
        [JsonProperty("str_date_of_end")] public string DateOfEnd { get; set; }

        /// <summary>
        /// int_closed is read into a bool; Json.NET takes a JSON true or false and also converts an
        /// integer token, where any nonzero value is true.
        /// </summary>
        [JsonProperty("int_closed")] public bool Closed { get; set; }

        //    "systemModifiedAt":"2023-09-06T11:36:34Z",
        [JsonProperty("systemModifiedAt")] public DateTime systemModifiedAt { get; set; }

        //    "guid":"902a5742-06b1-ee11-8445-00155dbac435"
        [JsonProperty("guid_id")] public Guid Guid { get; set; }
    }
}
