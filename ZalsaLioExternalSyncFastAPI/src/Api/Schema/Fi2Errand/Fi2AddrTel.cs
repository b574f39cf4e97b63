using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2addr_tel")]
    public class Fi2AddrTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        /// <summary>
        /// Kept as text, so a leading zero, a plus sign, spaces or dashes read as written.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
