/*
 * Maps one contact email address, with a usage attribute qualifying the address text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2cont_email")]
    public class Fi2ContEmail
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
