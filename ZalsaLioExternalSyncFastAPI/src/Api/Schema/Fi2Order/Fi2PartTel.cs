using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2part_tel")]
    public class Fi2PartTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        /// <summary>
        /// Text, so no phone format fails to read.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
