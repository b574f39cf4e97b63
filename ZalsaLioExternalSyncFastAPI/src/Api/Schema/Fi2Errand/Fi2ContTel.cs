using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2cont_tel")]
    public class Fi2ContTel
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }

        /// <summary>
        /// The number is kept as text.
        /// </summary>
        [XmlText]
        public string Text { get; set; }
    }
}
