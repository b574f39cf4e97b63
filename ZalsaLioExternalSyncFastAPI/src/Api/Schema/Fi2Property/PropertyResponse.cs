using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property
{
    /// <summary>
    /// Matched with no namespace; a fi2simplemessage root in another namespace makes Deserialize
    /// throw.
    /// </summary>
    [XmlRoot(ElementName ="fi2simplemessage")]
    public class PropertyResponse
    {
        [XmlElement(ElementName ="fi2property")]
        public List<Fi2Property> Fi2Properties { get; set; }
    }
}
