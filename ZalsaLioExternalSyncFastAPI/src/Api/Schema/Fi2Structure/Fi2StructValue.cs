/*
 * One code and value pair of a structure, plus the fi2value_scheme block naming the scheme it
 * belongs to.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2struct_value")]
	public class Fi2StructValue
	{
		[XmlElement(ElementName = "fi2value_code")]
		public string Fi2ValueCode { get; set; }
		[XmlElement(ElementName = "fi2value_value")]
		public string Fi2ValueValue { get; set; }
		[XmlElement(ElementName = "fi2value_scheme")]
		public Fi2ValueScheme Fi2ValueScheme { get; set; }
	}
}
