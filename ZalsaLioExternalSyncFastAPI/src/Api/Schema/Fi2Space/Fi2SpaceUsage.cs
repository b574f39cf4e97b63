/*
 * Usage classification of a space, built like Fi2SpaceClass but read from a different element
 * name: a code string and its Fi2ClassScheme.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    [XmlRoot(ElementName ="fi2space_usage")]
    public class Fi2SpaceUsage
    {
        [XmlElement(ElementName ="fi2class_code")]
        public string Fi2ClassCode { get; set; }
        [XmlElement(ElementName ="fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
