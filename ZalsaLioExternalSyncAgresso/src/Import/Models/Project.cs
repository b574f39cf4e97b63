/*
 * Binds one project record from the AgressoQE XML. Through MapTo it names the columns for the
 * project code, name, period and customer. dim_value is the one property flagged true and fills
 * str_code_of_project. The other fields are read as text with no column named.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class Project
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        [XmlElement("attribute_id")]
        public string Attribute_id { get; set; }

        /// <summary>
        /// maxLength 50 is passed to MapTo for str_name. The description itself is read at any
        /// length.
        /// </summary>
        [XmlElement("description")]
        [MapTo("str_name", maxLength: 50)]
        public string Description { get; set; }

        [XmlElement("dim_value")]
        [MapTo("str_code_of_project", true)]
        public string Dim_value { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        /// <summary>
        /// period_from and period_to stay raw strings here, with no date parsing, before being
        /// named for the str_date columns.
        /// </summary>
        [XmlElement("period_from")]
        [MapTo("str_date_of_beginning")]
        public string Period_from { get; set; }

        [XmlElement("period_to")]
        [MapTo("str_date_of_end")]
        public string Period_to { get; set; }

        [XmlElement("rel_value")]
        public string Rel_value { get; set; }

        [XmlElement("status")]
        public string Status { get; set; }

        [XmlElement("user_id")]
        public string User_id { get; set; }

        [XmlElement("value_1")]
        public string Value_1 { get; set; }

        [XmlElement("wf_state")]
        public string Wf_state { get; set; }

        /// <summary>
        /// customer goes to str_customer_number as text, with no link to the Customer class checked
        /// here.
        /// </summary>
        [XmlElement("customer")]
        [MapTo("str_customer_number")]
        public string Customer { get; set; }
    }
}
