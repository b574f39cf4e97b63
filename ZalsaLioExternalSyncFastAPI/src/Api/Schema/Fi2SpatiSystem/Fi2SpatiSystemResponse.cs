/*
 * Root fi2simplemessage for spatial systems: each fi2spatisystem child becomes one Fi2SpatiSystem
 * in the list, in document order.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem
{
    [XmlRoot(ElementName = "fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class Fi2SpatiSystemResponse
    {
        [XmlElement(ElementName ="fi2spatisystem")]
        public List<Fi2SpatiSystem> Fi2Spatisystem { get; set; }
    }
}
