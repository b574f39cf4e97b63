/*
 * Maps fi2order_address, the address attached to an order, with a single address line and with
 * phone entries kept as a list of repeated fi2addr_tel elements.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_address")]
    public class Fi2OrderAddress
    {
        [XmlElement(ElementName = "fi2addr_class")]
        public Fi2AddrClass Fi2AddrClass { get; set; }
        /// <summary>
        /// Holds one fi2addr_addrline, unlike the contact address, which collects them into a list.
        /// </summary>
        [XmlElement(ElementName = "fi2addr_addrline")]
        public Fi2AddrAddrline Fi2AddrAddrline { get; set; }
        /// <summary>
        /// A string, so leading zeros and spaces survive, and a missing element stays null and is not written.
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
        /// Repeated fi2addr_tel siblings, with no wrapper element, each become one list entry.
        /// </summary>
        [XmlElement(ElementName = "fi2addr_tel")]
        public List<Fi2AddrTel> Fi2AddrTel { get; set; }
    }
}
