/*
 * Maps one fi2structure element in the fi2 1.31 namespace. It is read either alone by a
 * single-structure GET or as an item of a StructureResponse page. Identifiers, values, name,
 * description and parent are nested types. The id attribute and the construction and
 * reconstruction years are kept as strings, so no year parsing happens here.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure
{
	[XmlRoot(ElementName = "fi2structure", Namespace = "http://www.fi2.se/schemas/1.31")]
	public class Fi2Structure
	{
		[XmlElement(ElementName = "fi2struct_ids")]
		public Fi2StructIds Fi2StructIds { get; set; }
		[XmlElement(ElementName = "fi2struct_value")]
		public List<Fi2StructValue> Fi2StructValue { get; set; }
		[XmlElement(ElementName = "fi2struct_number")]
		public string Fi2StructNumber { get; set; }
		[XmlElement(ElementName = "fi2struct_name")]
		public Fi2StructName Fi2StructName { get; set; }
		[XmlElement(ElementName = "fi2struct_descr")]
		public Fi2StructDescr Fi2StructDescr { get; set; }
		[XmlElement(ElementName = "fi2struct_constryear")]
		public string Fi2StructConstryear { get; set; }
		[XmlElement(ElementName = "fi2struct_reconstryear")]
		public string Fi2StructReconstryear { get; set; }
		[XmlElement(ElementName = "fi2struct_parentobject")]
		public Fi2StructParentobject Fi2StructParentobject { get; set; }
		[XmlAttribute(AttributeName = "id")]
		public string Id { get; set; }
	}
}
