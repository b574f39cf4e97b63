/*
 * Holds the single fi2_id text of a parent reference as a plain string.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2parent_ids")]
	public class Fi2ParentIds
	{
		[XmlElement(ElementName = "fi2_id")]
		public string Fi2Id { get; set; }
	}

}
