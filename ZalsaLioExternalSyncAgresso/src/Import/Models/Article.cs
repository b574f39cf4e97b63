/*
 * Describes one article record of the AgressoQE XML as XmlSerializer binds it: each property reads
 * the element named in its XmlElement attribute, and the few that also carry MapTo name a column
 * to copy to. Nearly every field is kept as raw text, so dates, flags, weights and codes arrive
 * unparsed. Only Purch_amt and Unit_price are decimal. MapTo sits on exactly three properties,
 * Art_descr, ArticleName and Unit_price, and ArticleName is the only one that passes true.
 */
using ZalsaLio.EntityFramework.Mapping;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    using System.Xml.Serialization;

    /// <summary>
    /// With XmlRoot set, the serializer expects an element named AgressoQE when it reads or writes
    /// this class as the root.
    /// </summary>
    [System.Xml.Serialization.XmlRootAttribute("AgressoQE")]
    public class Article
    {

        /// <summary>
        /// _recno, _section and tab open every Agresso model in this folder. A string element that
        /// is absent leaves its property null, while an empty element gives an empty string.
        /// </summary>
        [System.Xml.Serialization.XmlElementAttribute("_recno")]
        public string _recno { get; set; }

        [XmlElement("_section")]
        public string _section { get; set; }

        [XmlElement("tab")]
        public string Tab { get; set; }

        [XmlElement("amount_set")]
        public string Amount_set { get; set; }

        [XmlElement("apar_id")]
        public string Apar_id { get; set; }

        [XmlElement("art_descr")]
        [MapTo("str_name")]
        public string Art_descr { get; set; }

        [XmlElement("art_gr_id")]
        public string Art_gr_id { get; set; }

        /// <summary>
        /// The XML element is article, but the property is ArticleName because C# does not let a
        /// member share the name of its enclosing type.
        /// </summary>
        [XmlElement("article")]
        [MapTo("str_no", true)]
        public string ArticleName { get; set; }

        [XmlElement("article_id")]
        public string Article_id { get; set; }

        [XmlElement("bflag")]
        public string Bflag { get; set; }

        [XmlElement("bonus_type")]
        public string Bonus_type { get; set; }

        [XmlElement("contract_ctr")]
        public string Contract_ctr { get; set; }

        [XmlElement("contract_id")]
        public string Contract_id { get; set; }

        [XmlElement("date_limitted")]
        public string Date_limitted { get; set; }

        [XmlElement("disc_type")]
        public string Disc_type { get; set; }

        [XmlElement("dummy_flag")]
        public string Dummy_flag { get; set; }

        [XmlElement("ean")]
        public string Ean { get; set; }

        [XmlElement("fixed_contract")]
        public string Fixed_contract { get; set; }

        [XmlElement("formula_id")]
        public string Formula_id { get; set; }

        [XmlElement("formula_id2")]
        public string Formula_id2 { get; set; }

        [XmlElement("guarantee")]
        public string Guarantee { get; set; }

        [XmlElement("kit_type")]
        public string Kit_type { get; set; }

        /// <summary>
        /// last_update and last_used are plain strings, so no date format is checked while reading.
        /// </summary>
        [XmlElement("last_update")]
        public string Last_update { get; set; }

        [XmlElement("last_used")]
        public string Last_used { get; set; }

        [XmlElement("location")]
        public string Location { get; set; }

        [XmlElement("lot_flag")]
        public string Lot_flag { get; set; }

        [XmlElement("nick_name")]
        public string Nick_name { get; set; }

        [XmlElement("order_level")]
        public string Order_level { get; set; }

        [XmlElement("order_val")]
        public string Order_val { get; set; }

        [XmlElement("overrun")]
        public string Overrun { get; set; }

        [XmlElement("price_gr")]
        public string Price_gr { get; set; }

        /// <summary>
        /// As a decimal, purch_amt must hold xs:decimal text such as 12.50. A comma separator like
        /// 12,50, or an empty element, makes deserialization throw. A missing element leaves the
        /// value at 0.
        /// </summary>
        [XmlElement("purch_amt")]
        public decimal Purch_amt { get; set; }

        [XmlElement("purch_rule")]
        public string Purch_rule { get; set; }

        [XmlElement("rent_flag")]
        public string Rent_flag { get; set; }

        [XmlElement("serial_cat")]
        public string Serial_cat { get; set; }

        [XmlElement("serial_flag")]
        public string Serial_flag { get; set; }

        [XmlElement("status")]
        public string Status { get; set; }

        [XmlElement("stock_flag")]
        public string Stock_flag { get; set; }

        [XmlElement("struct_flag")]
        public string Struct_flag { get; set; }

        [XmlElement("tax_code_po")]
        public string Tax_code_po { get; set; }

        [XmlElement("unique_flag")]
        public string Unique_flag { get; set; }

        [XmlElement("unit_code")]
        public string Unit_code { get; set; }

        /// <summary>
        /// The same decimal rules as Purch_amt apply here. The parsed value goes to MapTo for
        /// dec_pricebuy with decimalScale 2.
        /// </summary>
        [XmlElement("unit_price")]
        [MapTo("dec_pricebuy", decimalScale: 2)]
        public decimal Unit_price { get; set; }

        [XmlElement("unit_value")]
        public string Unit_value { get; set; }

        [XmlElement("user_id")]
        public string User_id { get; set; }

        [XmlElement("value_1")]
        public string Value_1 { get; set; }

        [XmlElement("warehouse")]
        public string Warehouse { get; set; }

        /// <summary>
        /// Weight and volume, with their unit codes, are kept as raw text and have no MapTo target.
        /// </summary>
        [XmlElement("weight")]
        public string Weight { get; set; }

        [XmlElement("weight_code")]
        public string Weight_code { get; set; }

        [XmlElement("volume")]
        public string Volume { get; set; }

        [XmlElement("volume_code")]
        public string Volume_code { get; set; }
    }
}
