/*
 * Page wrapper for structure lists: each fi2structure child of fi2simplemessage becomes one list
 * item.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
	public class StructureResponse
	{
		[XmlElement(ElementName = "fi2structure")]
		public List<Fi2Structure> Fi2Structures { get; set; }
	}
}
