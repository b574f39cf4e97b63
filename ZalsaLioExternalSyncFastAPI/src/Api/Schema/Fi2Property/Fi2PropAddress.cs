/*
 * Maps a property's fi2prop_address: an address class, a description, one address line, zipcode,
 * city and country. The class and the address line have their own types. The other parts are
 * strings taken from element text, and a child missing from the XML leaves its property null.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2prop_address")]
    public class Fi2PropAddress
    {
        [XmlElement(ElementName ="fi2addr_class")]
        public Fi2AddrClass Fi2AddrClass { get; set; }
       [XmlElement(ElementName ="fi2addr_descr")]
        public string Fi2AddrDescr { get; set; }
        [XmlElement(ElementName ="fi2addr_addrline")]
        public Fi2AddrAddrline Fi2AddrAddrline { get; set; }
        [XmlElement(ElementName ="fi2addr_zipcode")]
        public string Fi2AddrZipcode { get; set; }
        [XmlElement(ElementName ="fi2addr_city")]
        public string Fi2AddrCity { get; set; }
        [XmlElement(ElementName ="fi2addr_country")]
        public string Fi2AddrCountry { get; set; }
    }
}
