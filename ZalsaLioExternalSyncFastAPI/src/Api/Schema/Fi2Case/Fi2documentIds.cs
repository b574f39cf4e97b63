/*
 * Document id is mapped to an int, so non-numeric fi2_id text makes deserialization throw.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2document_ids")]
	public class Fi2documentIds
	{
		[XmlElement(ElementName = "fi2_id")]
		public int Fi2Id { get; set; }
	}

}
