/*
 * Binds one customer record from the AgressoQE XML and, through MapTo, names the column each used
 * element feeds. Apar_id is the only property flagged true and fills str_no. The address passes a
 * whitespace pattern and apar_name a length limit of 50.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class Customer
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        [XmlElement("address")]
        [MapTo("str_invoice_address1", regexPattern: @"\s+", regexReplaceWith: " ")]
        public string Address { get; set; }

        /// <summary>
        /// maxLength 50 is handed to MapTo for str_assigner. No length is checked while the XML is
        /// read.
        /// </summary>
        [XmlElement("apar_name")]
        [MapTo("str_assigner", maxLength: 50)]
        public string Apar_name { get; set; }

        [XmlElement("comp_reg_no")]
        [MapTo("str_corporateno")]
        public string Comp_reg_no { get; set; }

        /// <summary>
        /// apar_gr_id and last_update are read but have no MapTo target.
        /// </summary>
        [XmlElement("apar_gr_id")]
        public string Apar_gr_id { get; set; }

        [XmlElement("apar_id")]
        [MapTo("str_no", true)]
        public string Apar_id { get; set; }

        [XmlElement("place")]
        [MapTo("str_invoice_city")]
        public string Place { get; set; }

        [XmlElement("zip_code")]
        [MapTo("str_invoice_postcode")]
        public string Zip_code { get; set; }

        [XmlElement("e_mail")]
        [MapTo("str_invoice_email")]
        public string E_mail { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("telephone_1")]
        [MapTo("str_invoice_phone")]
        public string Telephone_1 { get; set; }

        [XmlElement("terms_id")]
        [MapTo("str_paycond")]
        public string Terms_id { get; set; }

        /// <summary>
        /// motpart is mapped to str_customer_category as raw text.
        /// </summary>
        [XmlElement("motpart")]
        [MapTo("str_customer_category")]
        public string Motpart { get; set; }

    }
}
