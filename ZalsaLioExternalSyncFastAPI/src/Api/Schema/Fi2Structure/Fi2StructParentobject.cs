/*
 * Names a structure's parent: the fi2item attribute gives the parent's kind and fi2parent_ids
 * gives its id.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2struct_parentobject")]
	public class Fi2StructParentobject
	{
		[XmlElement(ElementName = "fi2parent_ids")]
		public Fi2ParentIds Fi2ParentIds { get; set; }
		[XmlAttribute(AttributeName = "fi2item")]
		public string Fi2Item { get; set; }
	}
}
