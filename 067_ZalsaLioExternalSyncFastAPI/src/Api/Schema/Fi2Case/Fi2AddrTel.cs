using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2addr_tel")]
    public class Fi2AddrTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }

        /// <summary>
        /// The number is parsed as int, so "012345" reads back as 12345, and "+" or spaces fail the
        /// read.
        /// </summary>
        [XmlText]
        public int Text { get; set; }
    }
}
