/*
 * XML shape of one time report: header fields followed by repeated row elements, each row a cost
 * line with quantity, buy price and voucher accounts. XmlSerializer matches elements by the names
 * given in the attributes, not by property names, so the attribute strings are what must agree
 * with the stored data.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.EntityFramework.Export.Models.Timereport
{
    /// <summary>
    /// A queued time report's str_data, read by Export.TimeReport. The class name is also the
    /// "Timereport." prefix a SyncParameterMap mapping line can name.
    /// </summary>
    public class Timereport
    {
        /// <summary>
        /// Not nullable, so a missing id element leaves 0.
        /// </summary>
        [XmlElement(ElementName = "id")]
        public int Id { get; set; }
        [XmlElement(ElementName = "int_status")]
        public int? Int_status { get; set; }
        [XmlElement(ElementName = "int_status_previous")]
        public int? Int_status_previous { get; set; }
        [XmlElement(ElementName = "int_workorder")]
        public int? Int_workorder { get; set; }
        [XmlElement(ElementName = "str_project")]
        public string Str_project { get; set; }
        [XmlElement(ElementName = "str_project_previous")]
        public string Str_project_previous { get; set; }
        [XmlElement(ElementName = "int_salesman_category")]
        public string Int_salesman_category { get; set; }
        /// <summary>
        /// Kept as text, so no date parsing or format check happens when the data is read.
        /// </summary>
        [XmlElement(ElementName = "time_date")]
        public string Time_date { get; set; }
        /// <summary>
        /// No wrapper element: each row element sits directly under the root and is added to this
        /// list in document order.
        /// </summary>
        [XmlElement(ElementName = "row")]
        public List<Row> Row { get; set; }
    }

    public class Row
    {
        [XmlElement(ElementName = "str_name")]
        public string Str_name { get; set; }
        [XmlElement(ElementName = "dec_quantity")]
        public decimal? Dec_quantity { get; set; }
        [XmlElement(ElementName = "dec_pricebuy")]
        public decimal? Dec_pricebuy { get; set; }
        [XmlElement(ElementName = "str_voucher_account")]
        public string Str_voucher_account { get; set; }
        [XmlElement(ElementName = "str_voucher_counteraccount")]
        public string Str_voucher_counteraccount { get; set; }
        [XmlElement(ElementName = "int_supplier")]
        public string Int_supplier { get; set; }
        [XmlElement(ElementName = "str_article_no")]
        public string Str_article_no { get; set; }
    }
}
