/*
 * Root fi2simplemessage for property data: each fi2property child directly under it becomes one
 * Fi2Property in Fi2Properties, in document order.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    [XmlRoot(ElementName ="fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
    public class PropertyResponse
    {
        [XmlElement(ElementName ="fi2property")]
        public List<Fi2Property> Fi2Properties { get; set; }
    }
}
