/*
 * Maps an order's fi2part_address element for XmlSerializer; unlike the other address shapes, it
 * keeps the zipcode only as a string, with no numeric view.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    /// <summary>
    /// XmlRoot names the element only when this class is the document root; as a member, the owning
    /// property's XmlElement name applies.
    /// </summary>
    [XmlRoot(ElementName = "fi2part_address")]
    public class Fi2PartAddress
    {
        [XmlElement(ElementName = "fi2addr_class")]
        public Fi2AddrClass Fi2AddrClass { get; set; }
        [XmlElement(ElementName = "fi2addr_descr")]
        public Fi2AddrDescr Fi2AddrDescr { get; set; }
        [XmlElement(ElementName = "fi2addr_addrline")]
        public List<Fi2AddrAddrline> Fi2AddrAddrline { get; set; }
        /// <summary>
        /// A string here, so leading zeros and spaces survive.
        /// </summary>
        [XmlElement(ElementName = "fi2addr_zipcode")]
        public string Fi2AddrZipcode { get; set; }
        [XmlElement(ElementName = "fi2addr_city")]
        public string Fi2AddrCity { get; set; }
        [XmlElement(ElementName = "fi2addr_country")]
        public string Fi2AddrCountry { get; set; }
        [XmlElement(ElementName = "fi2addr_region")]
        public string Fi2AddrRegion { get; set; }
        /// <summary>
        /// Resolves to this namespace's Fi2AddrTel, which keeps the number as text, so a number
        /// with a plus sign and spaces passes through unchanged.
        /// </summary>
        [XmlElement(ElementName = "fi2addr_tel")]
        public List<Fi2AddrTel> Fi2AddrTel { get; set; }
        [XmlAttribute(AttributeName = "guid")]
        public string Guid { get; set; }
        /// <summary>
        /// Character data placed directly in the element, beside its children.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
