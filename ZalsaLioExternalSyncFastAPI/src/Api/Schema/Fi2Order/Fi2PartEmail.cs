/*
 * One fi2part_email element: the usage attribute, plus the address as the element's text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2part_email")]
    public class Fi2PartEmail
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
