/*
 * Maps a case's documents element: a document class, ids, a description and a link kept as a plain
 * string. Each child is a single property here, not a list.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case
{
    [XmlRoot(ElementName = "fi2case_documents")]
    public class Fi2CaseDocuments
    {
        [XmlElement(ElementName = "fi2document_class")]
        public Fi2documentClass Fi2documentClass { get; set; }

        [XmlElement(ElementName = "fi2document_ids")]
        public Fi2documentIds Fi2documentIds { get; set; }

        [XmlElement(ElementName = "fi2document_descr")]
        public Fi2documentDescr Fi2documentDescr { get; set; }

        [XmlElement(ElementName = "fi2document_link")]
        public string Fi2documentLink { get; set; }
    }
}
