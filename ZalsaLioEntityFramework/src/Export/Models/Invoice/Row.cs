/*
 * Describes one invoice row for XML serialization. Each property is written as an element named
 * after the matching lower-case column, such as dec_price.
 */
using System.Xml.Serialization;

namespace ZalsaLio.EntityFramework.Export.Models.Invoice
{
    /// <summary>
    /// One "row" element of an exported invoice.
    /// </summary>
    public class Row
    {
        /// <summary>
        /// The element names, not the property names, fix the XML. Renaming a property leaves the
        /// output unchanged, while editing an ElementName changes what readers see.
        /// </summary>
        [XmlElement(ElementName = "str_type_of_row")]
        public string Str_type_of_row { get; set; }
        [XmlElement(ElementName = "str_name")]
        public string Str_name { get; set; }
        [XmlElement(ElementName = "str_imported_articleno")]
        public string Str_imported_articleno { get; set; }
        [XmlElement(ElementName = "str_unit")]
        public string Str_unit { get; set; }
        [XmlElement(ElementName = "dec_price")]
        public decimal? Dec_price { get; set; }
        [XmlElement(ElementName = "dec_discount")]
        public decimal? Dec_discount { get; set; }
        [XmlElement(ElementName = "dec_pricesum")]
        public decimal? Dec_pricesum { get; set; }
        [XmlElement(ElementName = "dec_quantity")]
        public decimal? Dec_quantity { get; set; }
        [XmlElement(ElementName = "int_workorder")]
        public int? Int_workorder { get; set; }
    }
}
