/*
 * Deserialization root for a namespaced fi2simplemessage carrying orders; each fi2order child
 * becomes one list entry.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class OrdersResponse
    {
        [XmlElement(ElementName = "fi2order")]
        public List<Fi2Order> Fi2Order { get; set; }
    }
}
