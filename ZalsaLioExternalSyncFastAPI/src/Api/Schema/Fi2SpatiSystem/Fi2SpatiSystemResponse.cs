using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    /// <summary>
    /// Matched with no namespace; a fi2simplemessage root in another namespace makes Deserialize
    /// throw.
    /// </summary>
    [XmlRoot(ElementName = "fi2simplemessage")]
    public class Fi2SpatiSystemResponse
    {
        [XmlElement(ElementName ="fi2spatisystem")]
        public List<Fi2SpatiSystem> Fi2Spatisystem { get; set; }
    }
}
