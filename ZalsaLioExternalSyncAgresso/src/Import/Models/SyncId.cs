using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    ///// <summary>
    ///// Sync identifyer.
    ///// Web service view: MelroroVIntSyncID
    ///// </summary>
    [XmlRoot(ElementName = "AgressoQE")]
    public class SyncId
    {
        /// <summary>
        /// Writes into Melroro. Identity column for Document Number. When a document is collected from Agresso a unique Document Number is issued. If the document is changed in Agresso the documentno (autoincrement) will be incremented for the document affected. The updated document can then be fetched separatly. Data type: INT IDENTITY SEED 1 INCREMENT 1
        /// </summary>
        [XmlElement(ElementName = "_recno")]
        public string _recno { get; set; }

        /// <summary>
        /// Writes into Melroro on Invoices if Agresso Source on Invoice is VI|x. Concatenation of apar_id and invoice or reference number, e.g. 3007-100224.
        /// </summary>
        [XmlElement(ElementName = "_section")]
        public string _section { get; set; }

        /// <summary>
        /// Not used.
        /// </summary>
        [XmlElement(ElementName = "tab")]
        public string Tab { get; set; }

        /// <summary>
        /// Not implemented
        /// </summary>
        [XmlElement(ElementName = "amount")]
        public string Amount { get; set; }

        /// <summary>
        /// Unique API identifyer for a supplier, debitor or ledger account.
        /// </summary>
        [XmlElement(ElementName = "apar_id")]
        public string Apar_id { get; set; }

        /// <summary>
        /// Only returns external tracking value or invoice reference number as descriptive text. No extension or other value will be returned.
        /// </summary>
        [XmlElement(ElementName = "description")]
        public string Description { get; set; }

        /// <summary>
        /// Optional tracking value External system document reference key. Will be the same as the voucherno on export.
        /// </summary>
        [XmlElement(ElementName = "ext_inv_ref")]
        public string Ext_inv_ref { get; set; }
    }
}
