using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2cont_tel")]
    public class Fi2ContTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        /// <summary>
        /// Kept as text, so any phone format reads without error.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
