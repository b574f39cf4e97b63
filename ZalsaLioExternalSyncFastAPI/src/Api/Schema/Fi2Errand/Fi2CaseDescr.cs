/*
 * Errand-side twin of the Fi2Case description class, with the same text, lang and usage mapping.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2case_descr")]
    public class Fi2CaseDescr
    {
        [XmlAttribute(AttributeName = "lang")]
        public string Lang { get; set; }

        [XmlAttribute(AttributeName = "usage")]
        public string Usage { get; set; }

        [XmlText]
        public string Text { get; set; }
    }
}
