/*
 * Maps one fi2spatisystem element: ids, class, values, name and full name, descriptions, address,
 * areas, start and end dates, and parent object. Values, descriptions and areas repeat and become
 * lists, and the ids are a list inside Fi2SpsysIds. Fi2SpatiSystemResponse collects these under a
 * fi2simplemessage root. The XmlRoot here only matters when one is read as the document root.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spatisystem", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2SpatiSystem
    {
        [XmlElement(ElementName ="fi2spsys_ids")]
        public Fi2SpsysIds Fi2SpsysIds { get; set; }
        [XmlElement(ElementName ="fi2spsys_class")]
        public Fi2SpsysClass Fi2SpsysClass { get; set; }
        [XmlElement(ElementName ="fi2spsys_value")]
        public List<Fi2SpsysValue> Fi2SpsysValue { get; set; }
        [XmlElement(ElementName ="fi2spsys_name")]
        public Fi2SpsysName Fi2SpsysName { get; set; }
        [XmlElement(ElementName ="fi2spsys_fullname")]
        public string Fi2SpsysFullname { get; set; }
        [XmlElement(ElementName ="fi2spsys_descr")]
        public List<Fi2SpsysDescr> Fi2SpsysDescr { get; set; }
        [XmlElement(ElementName ="fi2spsys_address")]
        public Fi2SpsysAddress Fi2SpsysAddress { get; set; }
        [XmlElement(ElementName ="fi2spsys_area")]
        public List<Fi2SpsysArea> Fi2SpsysArea { get; set; }
        /// <summary>
        /// Start and end dates stay raw strings; nothing here parses or compares them.
        /// </summary>
        [XmlElement(ElementName ="fi2spsys_startdate")]
        public string Fi2SpsysStartdate { get; set; }
        [XmlElement(ElementName ="fi2spsys_enddate")]
        public string Fi2SpsysEnddate { get; set; }
        [XmlElement(ElementName ="fi2spsys_parentobject")]
        public Fi2SpsysParentobject Fi2SpsysParentobject { get; set; }
        [XmlAttribute(AttributeName ="id")]
        public string Id { get; set; }
    }
}
