/*
 * Holds one supplier record as string properties and an integer id, with no logic or validation;
 * organisation number, telephone and fax are text, so leading zeros and separators are kept.
 */
namespace ZalsaLio.EntityFramework
{
    public class supplier_fraud_list
    {
        public int id { get; set; }
        public string str_supplier_name { get; set; }
        public string str_supplier_company_name { get; set; }
        public string str_organisation_number { get; set; }
        public string str_bgiro { get; set; }
        public string str_pgiro { get; set; }
        public string str_zip_city { get; set; }
        public string str_mailing_address { get; set; }
        public string str_telephone { get; set; }
        public string str_fax { get; set; }
    }
}
