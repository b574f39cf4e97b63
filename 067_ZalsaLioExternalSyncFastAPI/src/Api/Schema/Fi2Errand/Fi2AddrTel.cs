using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2addr_tel")]
    public class Fi2AddrTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        /// <summary>
        /// Int32: a number with a plus sign, spaces or dashes, or one above 2147483647, throws.
        /// </summary>
        [XmlText]
        public int Text { get; set; }
    }
}
