/*
 * Binds one supplier address record from the AgressoQE XML. It has the same elements as
 * CustomerAddress but maps them to plain columns such as str_mailing_address, str_city,
 * str_zipcode, str_email and str_telephone. It also maps url_path to str_www. dim_value is the one
 * property flagged true and fills str_number.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class SupplierAddress
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        /// <summary>
        /// \s+ matches every run of whitespace, so with " " as the replacement, "A\n\tB" would
        /// become "A B".
        /// </summary>
        [XmlElement("address")]
        [MapTo("str_mailing_address", regexPattern: @"\s+", regexReplaceWith: " ")]
        public string Address { get; set; }

        [XmlElement("address_id")]
        public string Address_id { get; set; }

        [XmlElement("address_type")]
        public string Address_type { get; set; }

        [XmlElement("agr_user_id")]
        public string Agr_user_id { get; set; }

        [XmlElement("attribute_id")]
        public string Attribute_id { get; set; }

        [XmlElement("country_code")]
        public string Country_code { get; set; }

        [XmlElement("description")]
        public string Description { get; set; }

        /// <summary>
        /// Here dim_value fills str_number, where CustomerAddress sends the same element to str_no.
        /// </summary>
        [XmlElement("dim_value")]
        [MapTo("str_number", true)]
        public string Dim_value { get; set; }

        [XmlElement("e_mail")]
        [MapTo("str_email")]
        public string E_mail { get; set; }

        /// <summary>
        /// e_mail_cc has no MapTo target. Only e_mail reaches str_email.
        /// </summary>
        [XmlElement("e_mail_cc")]
        public string E_mail_cc { get; set; }

        [XmlElement("ean")]
        public string Ean { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("place")]
        [MapTo("str_city")]
        public string Place { get; set; }

        [XmlElement("pos_title")]
        public string Pos_title { get; set; }

        [XmlElement("province")]
        public string Province { get; set; }

        [XmlElement("sequence_no")]
        public string Sequence_no { get; set; }

        [XmlElement("tax_system")]
        public string Tax_system { get; set; }

        [XmlElement("telephone_1")]
        [MapTo("str_telephone")]
        public string Telephone_1 { get; set; }

        /// <summary>
        /// Only telephone_1 is mapped. telephone_2 through telephone_7 are read onto the object and
        /// have no column named.
        /// </summary>
        [XmlElement("telephone_2")]
        public string Telephone_2 { get; set; }

        [XmlElement("telephone_3")]
        public string Telephone_3 { get; set; }

        [XmlElement("telephone_4")]
        public string Telephone_4 { get; set; }

        [XmlElement("telephone_5")]
        public string Telephone_5 { get; set; }

        [XmlElement("telephone_6")]
        public string Telephone_6 { get; set; }

        [XmlElement("telephone_7")]
        public string Telephone_7 { get; set; }

        /// <summary>
        /// url_path is mapped here, unlike in CustomerAddress, and goes to str_www as raw text.
        /// </summary>
        [XmlElement("url_path")]
        [MapTo("str_www")]
        public string Url_path { get; set; }

        [XmlElement("user_id")]
        public string User_id { get; set; }

        [XmlElement("wf_state")]
        public string Wf_state { get; set; }

        /// <summary>
        /// zip_code goes to str_zipcode as a string, so leading zeros in a postcode are kept.
        /// </summary>
        [XmlElement("zip_code")]
        [MapTo("str_zipcode")]
        public string Zip_code { get; set; }
    }
}
