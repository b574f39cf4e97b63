/*
 * Binds one price row from the AgressoQE XML. Only two properties carry MapTo. article fills
 * str_no and is flagged true. sales_amt is the single mapped value, going to dec_price with
 * decimalScale 2. Customer, date and currency fields are read as text but named for no column.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class Price
    {

        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        [XmlElement("add_up")]
        public string Add_up { get; set; }

        [XmlElement("address_id")]
        public string Address_id { get; set; }

        [XmlElement("apar_gr_id")]
        public string Apar_gr_id { get; set; }

        [XmlElement("apar_id")]
        public string Apar_id { get; set; }

        /// <summary>
        /// Both article_id and article are read. Only article has MapTo and the true flag.
        /// </summary>
        [XmlElement("article_id")]
        public string Article_id { get; set; }

        [XmlElement("article")]
        [MapTo("str_no", true)]
        public string Article { get; set; }

        [XmlElement("currency")]
        public string Currency { get; set; }

        /// <summary>
        /// date_from and date_to stay strings, so their format is not checked while reading.
        /// </summary>
        [XmlElement("date_from")]
        public string Date_from { get; set; }

        [XmlElement("date_to")]
        public string Date_to { get; set; }

        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("multiplier")]
        public string Multiplier { get; set; }

        [XmlElement("price_code")]
        public string Price_code { get; set; }

        /// <summary>
        /// sales_amt must hold xs:decimal text such as 99.90. An empty element or a comma separator
        /// throws during deserialization, and a missing one leaves 0.
        /// </summary>
        [XmlElement("sales_amt")]
        [MapTo("dec_price", decimalScale: 2)]
        public decimal Sales_amt { get; set; }

        [XmlElement("unit_code")]
        public string Unit_code { get; set; }

        [XmlElement("user_id")]
        public string User_id { get; set; }

        [XmlElement("price_gr")]
        public string Price_gr { get; set; }
    }
}
