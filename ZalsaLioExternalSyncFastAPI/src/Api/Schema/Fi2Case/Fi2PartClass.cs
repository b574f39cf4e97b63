using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	/// <summary>
	/// Classifies a part by a code read within the given scheme.
	/// </summary>
	[XmlRoot(ElementName = "fi2part_class")]
	public class Fi2PartClass
	{
		[XmlElement(ElementName = "fi2class_code")]
		public string Fi2ClassCode { get; set; }
		[XmlElement(ElementName = "fi2class_scheme")]
		public Fi2ClassScheme Fi2ClassScheme { get; set; }
	}

}
