/*
 * Holds one imported supplier row as plain settable properties; only id is non-nullable, so every
 * other column, including the supplier number and name, may be empty.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    /// <summary>
    /// Table for importing data into table t_supplier (supplier)
    /// </summary>
    public class imported_supplier
    {
        public int id { get; set; }
        public int? int_company { get; set; }
        /// <summary>
        /// Organisation, giro and phone numbers are strings, so leading zeros and separators are
        /// kept exactly as imported.
        /// </summary>
        public string str_organisation_number { get; set; }
        public string str_bgiro { get; set; }
        public string str_pgiro { get; set; }
        public string str_telephone { get; set; }
        public string str_telephone2 { get; set; }
        public string str_number { get; set; }
        public string str_name { get; set; }
        public string str_our_customer_number { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public string str_mailing_address { get; set; }
        public string str_zipcode { get; set; }
        public string str_city { get; set; }
        /// <summary>
        /// A payment-terms code and a payment-terms text sit in separate columns, and neither is
        /// derived from the other here.
        /// </summary>
        public string str_code_of_terms_of_payment { get; set; }
        public int? int_ocr_supplier { get; set; }
        public string str_document { get; set; }
        public string str_mailing_address2 { get; set; }
        public string str_www { get; set; }
        public string str_email { get; set; }
        public string str_preacct { get; set; }
        public int? int_nodelete { get; set; }
        public string str_termsofpayment { get; set; }
        /// <summary>
        /// int_inactive, int_nodelete and int_ocr_supplier are nullable integers, not bools.
        /// </summary>
        public int? int_inactive { get; set; }
        public Guid? guid_id { get; set; }
    }
}
