/*
 * Maps an element whose entire text content is read as the access token string.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "FastAPI-AccessToken")]
    public class FastApiAccessToken
    {
        [XmlText]
        public string Text { get; set; }
    }
}
