/*
 * Three nested shapes for a vehicle voucher reply. VehicleVoucherResponse holds tasks under
 * vouchertask, and each VoucherTaskResponse holds rows under vouchers. JsonProperty maps every
 * property to an all-lowercase JSON key.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace Melroro.ApiClient.Responses
{
    public class VehicleVoucherResponse
    {
        /// <summary>
        /// A missing vouchertask key leaves this list null, not empty.
        /// </summary>
        [JsonProperty(PropertyName = "vouchertask")]
        public List<VoucherTaskResponse> VoucherTask { get; set; }
    }
    
    /// <summary>
    /// Numbers are nullable, so absent JSON values stay null. Date and year are kept as strings, so
    /// no date parsing happens here and the API's text format reaches callers unchanged.
    /// </summary>
    public class VehicleVoucherRowResponse
    {
        [JsonProperty(PropertyName = "documentno")]
        public int? DocumentNo { get; set; }

        [JsonProperty(PropertyName = "type")]
        public string Type { get; set;}

        [JsonProperty(PropertyName = "projectnumber")]
        public string ProjectNumber { get; set;}

        [JsonProperty(PropertyName = "project0")]
        public int? Project0 { get; set;}

        [JsonProperty(PropertyName = "project1")]
        public int? Project1 { get; set;}

        [JsonProperty(PropertyName = "project2")]
        public int? Project2 { get; set;}

        [JsonProperty(PropertyName = "date")]
        public string Date { get; set;}

        [JsonProperty(PropertyName = "info")]
        public string Info { get; set;}

        [JsonProperty(PropertyName = "companyid")]
        public int? CompanyId { get; set;}

        /// <summary>
        /// Credit, Debit and Sum are decimal, which keeps exact amounts rather than floating point
        /// values.
        /// </summary>
        [JsonProperty(PropertyName = "credit")]
        public decimal? Credit { get; set;}

        [JsonProperty(PropertyName = "debit")]
        public decimal? Debit { get; set;}

        [JsonProperty(PropertyName = "year")]
        public string Year { get; set;}

        [JsonProperty(PropertyName = "accountnumber")]
        public string AccountNumber { get; set;}

        [JsonProperty(PropertyName = "referencetype")]
        public string ReferenceType { get; set;}

        [JsonProperty(PropertyName = "row")]
        public int? Row { get; set;}

        /// <summary>
        /// NoDelete and Deleted are ints, not bools, so callers compare numbers.
        /// </summary>
        [JsonProperty(PropertyName = "nodelete")]
        public int? NoDelete { get; set;}

        [JsonProperty(PropertyName = "sum")]
        public decimal? Sum { get; set;}

        [JsonProperty(PropertyName = "verification")]
        public int? Verification { get; set;}

        [JsonProperty(PropertyName = "verificationname")]
        public string VerificationName { get; set;}

        [JsonProperty(PropertyName = "deleted")]
        public int? Deleted { get; set;}
    }

    public class VoucherTaskResponse
    {
        /// <summary>
        /// TransactionDate below is also kept as a raw string.
        /// </summary>
        [JsonProperty(PropertyName = "posttype")]
        public string PostType { get; set;}

        [JsonProperty(PropertyName = "description")]
        public string Description { get; set;}
        [JsonProperty(PropertyName = "transactiondate")]
        public string TransactionDate { get; set;}

        /// <summary>
        /// A null or missing vouchers key leaves this list null, not empty.
        /// </summary>
        [JsonProperty(PropertyName = "vouchers")]
        public List<VehicleVoucherRowResponse> Vouchers { get; set;}
    }
}
