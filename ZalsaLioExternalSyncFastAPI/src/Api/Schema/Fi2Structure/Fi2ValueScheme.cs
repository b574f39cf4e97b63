/*
 * Identifies a value scheme by id, name and url, the same three elements the case update writes in
 * each value's scheme block.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2value_scheme")]
	public class Fi2ValueScheme
	{
		[XmlElement(ElementName = "fi2scheme_id")]
		public string Fi2SchemeId { get; set; }
		[XmlElement(ElementName = "fi2scheme_name")]
		public string Fi2SchemeName { get; set; }
		[XmlElement(ElementName = "fi2scheme_url")]
		public string Fi2SchemeUrl { get; set; }
	}
}
