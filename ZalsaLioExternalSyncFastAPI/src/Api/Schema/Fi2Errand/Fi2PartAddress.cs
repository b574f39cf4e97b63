using System.Collections.Generic;
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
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
        /// The zip code is an int, so "01234" comes back as 1234, spaced text fails the read, and
        /// an unset value is written as 0.
        /// </summary>
        [XmlElement(ElementName = "fi2addr_zipcode")]
        public int Fi2AddrZipcode { get; set; }

        [XmlElement(ElementName = "fi2addr_city")]
        public string Fi2AddrCity { get; set; }

        [XmlElement(ElementName = "fi2addr_country")]
        public string Fi2AddrCountry { get; set; }

        [XmlElement(ElementName = "fi2addr_region")]
        public string Fi2AddrRegion { get; set; }

        [XmlElement(ElementName = "fi2addr_tel")]
        public List<Fi2AddrTel> Fi2AddrTel { get; set; }

        [XmlAttribute(AttributeName = "guid")]
        public string Guid { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
