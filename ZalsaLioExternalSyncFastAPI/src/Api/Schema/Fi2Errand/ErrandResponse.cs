/*
 * Deserialization root for a namespaced fi2simplemessage response; each fi2errand child element
 * becomes one entry of the Fi2Errand list.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
{
    [XmlRoot(ElementName = "fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class ErrandResponse
    {
        [XmlElement(ElementName = "fi2errand")]
        public List<Fi2Errand> Fi2Errand { get; set; }
    }
}
