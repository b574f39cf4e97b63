/*
 * Collects every fi2_id child as an Fi2Id, so a party can carry several identifiers, each with its
 * own usage.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2part_ids")]
	public class Fi2PartIds
	{
		[XmlElement(ElementName = "fi2_id")]
		public List<Fi2Id> Fi2Id { get; set; }
	}

}
