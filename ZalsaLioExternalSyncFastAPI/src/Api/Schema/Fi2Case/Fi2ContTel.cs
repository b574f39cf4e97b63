/*
 * An fi2cont_tel element: the number as element text plus a usage attribute.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2cont_tel")]
	public class Fi2ContTel
	{
		[XmlAttribute(AttributeName = "usage")]
		public string Usage { get; set; }
		[XmlText]
		public string Text { get; set; }
	}

}
