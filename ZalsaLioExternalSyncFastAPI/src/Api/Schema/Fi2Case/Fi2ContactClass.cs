/*
 * A contact's classification: the class code as text plus the Fi2ClassScheme that gives the code
 * its meaning.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2contact_class")]
	public class Fi2ContactClass
	{
		[XmlElement(ElementName = "fi2class_code")]
		public string Fi2ClassCode { get; set; }
		[XmlElement(ElementName = "fi2class_scheme")]
		public Fi2ClassScheme Fi2ClassScheme { get; set; }
	}

}
