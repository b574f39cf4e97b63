/*
 * Maps the errormessage XML that the service returns with a failed status, whose friendlymessage
 * becomes the exception text. The object-typed developer message and more-info fields receive
 * their content as XML nodes.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema
{
    [XmlRoot(ElementName = "errormessage")]
    public class Errormessage
    {
        [XmlElement(ElementName = "errorcode")]
        public int Errorcode { get; set; }

        [XmlElement(ElementName = "friendlymessage")]
        public string Friendlymessage { get; set; }

        [XmlElement(ElementName = "developermessage")]
        public object Developermessage { get; set; }

        [XmlElement(ElementName = "moreinfo")]
        public object Moreinfo { get; set; }
    }
}
