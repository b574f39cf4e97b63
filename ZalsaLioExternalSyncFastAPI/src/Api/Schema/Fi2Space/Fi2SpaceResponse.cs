using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space
{
    /// <summary>
    /// The root must be fi2simplemessage in this namespace, or deserialization throws.
    /// </summary>
    [XmlRoot(ElementName ="fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2SpaceResponse
    {
        /// <summary>
        /// The element name, not the class, decides what is read: each fi2space child becomes
        /// a Fi2Space.
        /// </summary>
        [XmlElement(ElementName ="fi2space")]
        public List<Fi2Space> Fi2Spaces { get; set; }
    }
}
