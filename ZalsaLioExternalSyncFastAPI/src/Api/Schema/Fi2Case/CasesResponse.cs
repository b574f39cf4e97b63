/*
 * XmlSerializer root for an fi2simplemessage in the 1.31 namespace, holding every fi2case child in
 * document order.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2simplemessage", Namespace = "http://www.fi2.se/schemas/1.31")]
	public class CasesResponse
	{
		[XmlElement(ElementName = "fi2case")]
		public List<Fi2Case> Fi2Case { get; set; }
	}

}
