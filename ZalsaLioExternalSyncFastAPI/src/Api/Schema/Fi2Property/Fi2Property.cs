/*
 * Maps one fi2property element to a tree of classes from this namespace: ids, class, values,
 * names, description, county, municipal, parish, region, VAT share, areas and address. Repeated
 * children (values, names, areas) become lists, and the rest become single objects or strings.
 * Inside PropertyResponse, the list member's XmlElement name decides which element is read. The
 * XmlRoot here applies only when a Fi2Property is the document root.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2property", Namespace ="http://www.fi2.se/schemas/1.31")]
    public class Fi2Property
    {
        [XmlElement(ElementName = "fi2prop_ids")]
        public Fi2PropIds Fi2PropIds { get; set; }
        [XmlElement(ElementName ="fi2prop_class")]
        public Fi2PropClass Fi2PropClass { get; set; }
        [XmlElement(ElementName ="fi2prop_value")]
        public List<Fi2PropValue> Fi2PropValue { get; set; }
        [XmlElement(ElementName ="fi2prop_name")]
        public List<Fi2PropName> Fi2PropName { get; set; }
        [XmlElement(ElementName ="fi2prop_descr")]
        public Fi2PropDescr Fi2PropDescr { get; set; }
        [XmlElement(ElementName ="fi2prop_county")]
        public string Fi2PropCounty { get; set; }
        [XmlElement(ElementName ="fi2prop_municipal")]
        public string Fi2PropMunicipal { get; set; }
        [XmlElement(ElementName ="fi2prop_parish")]
        public string Fi2PropParish { get; set; }
        [XmlElement(ElementName ="fi2prop_region")]
        public string Fi2PropRegion { get; set; }
        /// <summary>
        /// The VAT share is kept as text; no numeric parsing happens here.
        /// </summary>
        [XmlElement(ElementName ="fi2prop_vatshare")]
        public string Fi2PropVatshare { get; set; }
        [XmlElement(ElementName ="fi2prop_area")]
        public List<Fi2PropArea> Fi2PropArea { get; set; }
        [XmlElement(ElementName ="fi2prop_address")]
        public Fi2PropAddress Fi2PropAddress { get; set; }
        [XmlAttribute(AttributeName ="id")]
        public string Id { get; set; }
    }
}
