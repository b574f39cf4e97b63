/*
 * A plain entity class for one imported_contact record, mapped by convention or context
 * configuration since it has no attributes.
 */
using System;

namespace ZalsaLio.EntityFramework
{
    public class imported_contact
    {
        public int id { get; set; }
        public Nullable<int> int_company { get; set; }
        public Nullable<int> int_contactid { get; set; }
        /// <summary>
        /// The customer is referenced by a number string, not an int id, and no foreign key or
        /// navigation to a customer entity is declared here.
        /// </summary>
        public string str_customer_number { get; set; }
        public string str_name { get; set; }
        public string str_telephone { get; set; }
        public string str_telephone2 { get; set; }
        public string str_mobilephone { get; set; }
        public string str_email { get; set; }
        public string str_notes { get; set; }
        public Nullable<System.DateTime> time_created { get; set; }
        public Nullable<System.DateTime> time_modified { get; set; }
        public Nullable<int> int_nodelete { get; set; }
        public Nullable<System.Guid> guid_id { get; set; }
    }
}
