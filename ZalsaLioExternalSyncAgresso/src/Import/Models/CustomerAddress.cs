/*
 * Binds one customer address record from the AgressoQE XML. Six of its properties carry MapTo.
 * Five of them name the same invoice columns that Customer uses for address, city, postcode,
 * e-mail and phone. The sixth is Dim_value, flagged true into str_no, so the identifying number
 * comes from dim_value rather than from any apar_id element, which this class does not read.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class CustomerAddress
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        /// <summary>
        /// \s+ matches each run of whitespace, line breaks included. With the replacement " ", a
        /// multi-line address such as "A\n  B" would become "A B".
        /// </summary>
        [XmlElement("address")]
        [MapTo("str_invoice_address1", regexPattern: @"\s+", regexReplaceWith: " ")]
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
        /// Dim_value is the only property passed true here. It supplies the str_no value that
        /// Customer takes from apar_id instead.
        /// </summary>
        [XmlElement("dim_value")]
        [MapTo("str_no", true)]
        public string Dim_value { get; set; }

        [XmlElement("e_mail")]
        [MapTo("str_invoice_email")]
        public string E_mail { get; set; }

        /// <summary>
        /// Only e_mail is mapped. e_mail_cc, telephone_2 to telephone_7, url_path and the rest are
        /// read onto the object with no column named.
        /// </summary>
        [XmlElement("e_mail_cc")]
        public string E_mail_cc { get; set; }

        [XmlElement("ean")]
        public string Ean { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("place")]
        [MapTo("str_invoice_city")]
        public string Place { get; set; }

        [XmlElement("pos_title")]
        public string Pos_title { get; set; }

        [XmlElement("province")]
        public string Province { get; set; }

        /// <summary>
        /// sequence_no is read as a string, so no numeric check happens on import.
        /// </summary>
        [XmlElement("sequence_no")]
        public string Sequence_no { get; set; }

        [XmlElement("tax_system")]
        public string Tax_system { get; set; }

        /// <summary>
        /// Only telephone_1 goes to str_invoice_phone. The other six telephone elements are read
        /// but not mapped.
        /// </summary>
        [XmlElement("telephone_1")]
        [MapTo("str_invoice_phone")]
        public string Telephone_1 { get; set; }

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

        [XmlElement("url_path")]
        public string Url_path { get; set; }

        [XmlElement("user_id")]
        public string User_id { get; set; }

        [XmlElement("wf_state")]
        public string Wf_state { get; set; }

        [XmlElement("zip_code")]
        [MapTo("str_invoice_postcode")]
        public string Zip_code { get; set; }
    }
}
