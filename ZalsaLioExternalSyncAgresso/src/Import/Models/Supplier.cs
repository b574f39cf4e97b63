/*
 * Describes one supplier row of the exported XML for XmlSerializer. MapTo attributes name the
 * target column for each imported field and how its text is cleaned or limited. Elements without
 * MapTo are read but have no target column.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class Supplier
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        /// <summary>
        /// Whitespace runs are collapsed to single spaces, and the result is limited to 35
        /// characters.
        /// </summary>
        [XmlElement("address")]
        [MapTo("str_mailing_address", regexPattern: @"\s+", regexReplaceWith: " ", maxLength: 35)]
        public string Address { get; set; }

        [XmlElement("apar_gr_id")]
        public string Apar_gr_id { get; set; }

        /// <summary>
        /// Key column: suppliers are matched on apar_id through str_number.
        /// </summary>
        [XmlElement("apar_id")]
        [MapTo("str_number", true)]
        public string Apar_id { get; set; }

        [XmlElement("apar_name")]
        [MapTo("str_name", maxLength: 50)]
        public string Apar_name { get; set; }

        [XmlElement("comp_reg_no")]
        [MapTo("str_organisation_number")]
        public string Comp_reg_no { get; set; }

        [XmlElement("e_mail")]
        [MapTo("str_email", regexReplaceWith: ",", regexPattern: @",\s+|\s+", maxLength: 70)]
        public string E_mail { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("place")]
        [MapTo("str_city")]
        public string Place { get; set; }

        [XmlElement("telephone_1")]
        [MapTo("str_telephone")]
        public string Telephone_1 { get; set; }

        [XmlElement("zip_code")]
        [MapTo("str_zipcode")]
        public string Zip_code { get; set; }
    }
}
