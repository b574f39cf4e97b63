/*
 * Maps a document entry of an order: its class, ids and description as nested elements, and its
 * link as plain text.
 */
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order
{
    [XmlRoot(ElementName = "fi2order_documents")]
    public class Fi2OrderDocuments
    {
        [XmlElement(ElementName = "fi2document_class")]
        public Fi2documentClass Fi2documentClass { get; set; }
        /// <summary>
        /// Its single id is an int, so non-numeric id text fails deserialization.
        /// </summary>
        [XmlElement(ElementName = "fi2document_ids")]
        public Fi2documentIds Fi2documentIds { get; set; }
        [XmlElement(ElementName = "fi2document_descr")]
        public Fi2documentDescr Fi2documentDescr { get; set; }
        [XmlElement(ElementName = "fi2document_link")]
        public string Fi2documentLink { get; set; }
    }
}
