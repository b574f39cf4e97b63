/*
 * Maps a contact's fi2cont_address. The zipcode travels as raw text in Fi2AddrZipcodeText, which
 * is the only zipcode member the serializer sees. Fi2AddrZipcode offers an int view that is parsed
 * from that same text and written back to it.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2cont_address")]
    public class Fi2ContAddress
    {
        [XmlElement(ElementName = "fi2addr_class")]
        public Fi2AddrClass Fi2AddrClass { get; set; }
        [XmlElement(ElementName = "fi2addr_descr")]
        public Fi2AddrDescr Fi2AddrDescr { get; set; }
        [XmlElement(ElementName = "fi2addr_addrline")]
        public List<Fi2AddrAddrline> Fi2AddrAddrline { get; set; }
        /// <summary>
        /// Read from the zipcode text with spaces removed, so an empty or non-numeric zipcode reads as 0;
        /// the text itself is kept as written.
        /// </summary>
        [XmlIgnore]
        public int Fi2AddrZipcode
        {
            get
            {
                int zip;
                // For example, "123 45" becomes "12345" and parses to 12345. "SE-123", or a value
                // too large for int such as "99999999999", fails the parse and leaves zip at 0.
                int.TryParse((Fi2AddrZipcodeText ?? "").Replace(" ", ""), out zip);
                return zip;
            }
            // Writes the number back as text, so leading zeros are lost: the text "01234" reads as
            // 1234, and setting that value stores "1234".
            set { Fi2AddrZipcodeText = value.ToString(); }
        }
        [XmlElement(ElementName = "fi2addr_zipcode")]
        public string Fi2AddrZipcodeText { get; set; }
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
