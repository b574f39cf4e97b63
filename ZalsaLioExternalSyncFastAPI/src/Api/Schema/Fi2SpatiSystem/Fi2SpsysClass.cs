/*
 * Maps only fi2class_scheme; unlike Fi2SpaceClass, no member reads a class code.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName ="fi2spsys_class")]
    public class Fi2SpsysClass
    {
        [XmlElement(ElementName = "fi2class_scheme")]
        public Fi2ClassScheme Fi2ClassScheme { get; set; }
    }
}
