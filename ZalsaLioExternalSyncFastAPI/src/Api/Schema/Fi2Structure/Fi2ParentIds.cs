/*
 * Maps fi2parent_ids, reading its single fi2_id child as plain text, without the usage attribute.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2parent_ids")]
	public class Fi2ParentIds
	{
		[XmlElement(ElementName = "fi2_id")]
		public string Fi2Id { get; set; }
	}
}
