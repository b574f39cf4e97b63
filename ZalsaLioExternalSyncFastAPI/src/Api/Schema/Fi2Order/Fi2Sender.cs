/*
 * Maps fi2sender: repeated fi2reference elements become a list, while the system identity is typed
 * object and is not bound to a class.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2sender")]
    public class Fi2Sender
    {
        [XmlElement(ElementName = "fi2reference")]
        public List<Fi2Reference> Fi2Reference { get; set; }
        [XmlElement(ElementName = "fi2systemidentity")]
        public object Fi2Systemidentity { get; set; }
    }
}
