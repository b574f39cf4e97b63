/*
 * Maps a sender: a list of references and a system identity declared as object without a fixed
 * shape.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand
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
