/*
 * One fi2_id element: the usage attribute qualifies the identifier, which is held as text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2_id")]
    public class Fi2Id
    {
        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }
        [XmlText]
        public string Text { get; set; }
    }
}
