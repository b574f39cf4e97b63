using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    /// <summary>
    /// Matched with no namespace; a root in another namespace makes Deserialize throw.
    /// </summary>
    [XmlRoot(ElementName ="fi2simplemessage")]
    public class Fi2SpaceResponse
    {
        /// <summary>
        /// The element name, not the class, decides what is read: each fi2spatisystem child becomes
        /// a Fi2Space.
        /// </summary>
        [XmlElement(ElementName ="fi2spatisystem")]
        public List<Fi2Space> Fi2Spaces { get; set; }
    }
}
