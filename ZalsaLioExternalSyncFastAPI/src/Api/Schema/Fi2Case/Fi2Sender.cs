/*
 * The message sender: every fi2reference child as a list entry, plus a system identity held as an
 * untyped object.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
	[XmlRoot(ElementName = "fi2sender")]
	public class Fi2Sender
	{
		[XmlElement(ElementName = "fi2reference")]
		public List<Fi2Reference> Fi2Reference { get; set; }
		[XmlElement(ElementName = "fi2systemidentity")]
		public object Fi2Systemidentity { get; set; }
	}

}
