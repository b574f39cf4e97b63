using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2addr_tel")]
    public class Fi2AddrTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        /// <summary>
        /// Parsed as Int32. Text with a plus sign, spaces or dashes, or a value above 2147483647,
        /// makes deserialization throw.
        /// </summary>
        [XmlText]
        public int Text { get; set; }
    }
}
