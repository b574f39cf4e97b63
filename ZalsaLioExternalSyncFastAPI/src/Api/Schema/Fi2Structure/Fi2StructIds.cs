/*
 * Wraps a structure's fi2_id identifier, with its usage attribute, inside fi2struct_ids.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2struct_ids")]
	public class Fi2StructIds
	{
		[XmlElement(ElementName = "fi2_id")]
		public Fi2Id Fi2Id { get; set; }
	}
}
