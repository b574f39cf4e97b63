using System;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    ///// <summary>
    ///// Invoice.
    ///// Web service view: ImportedProject
    ///// </summary>
    [XmlRoot(ElementName = "AgressoQE")]
    public class Invoice
    {
        /// <summary>
        /// Identity column for Document Number. When a document is collected from Agresso a unique Document Number is issued. If the document is changed in Agresso the documentno (autoincrement) will be incremented for the document affected. The updated document can then be fetched separatly. Data type: INT IDENTITY SEED 1 INCREMENT 1
        /// </summary>
        [XmlElement(ElementName = "_recno")]
        public string _recno { get; set; }

        /// <summary>
        /// _section has no summary and is kept as plain text. The decimal fields below are not
        /// nullable: a missing element reads as 0, so a real zero cannot be told apart from an
        /// absent one, and an empty element fails with XmlSerializer.
        /// </summary>
        [XmlElement(ElementName = "_section")]
        public string _section { get; set; }

        /// <summary>
        /// Unique person company ID prefix. If standard - concatenate tab with the apar_id, e.g. 300512111200707091200。If company ID or any other is used 3005&LEGACY2800000015, eg. query the debtor with the LEGACY ID 2800000015, will return the unique AparID that would be used to identify the debitor in agresso, eg 1007147 which would yield  the full tab 3005-1007147
        /// </summary>
        [XmlElement(ElementName = "tab")]
        public string Tab { get; set; }

        /// <summary>
        /// Unique person company ID prefix. If standard - concatenate tab with the apar_id, e.g. 300512111200707091200。If company ID or any other is used 3005&LEGACY2800000015, eg. query the debtor with the LEGACY ID 2800000015, will return the unique AparID that would be used to identify the debitor in agresso, eg 1007147 which would yield  the full tab 3005-1007147
        /// </summary>
        [XmlElement(ElementName = "account")]
        public string Account { get; set; }

        /// <summary>
        /// The gross amount (in transaction currency).
        /// </summary>
        [XmlElement(ElementName = "amount")]
        public decimal Amount { get; set; }

        /// <summary>
        /// Amount based on the tax code associated with the line. The full amount is calculated on the first line generated from the above unit amount.Data type: NUMERIC(20,2)
        /// </summary>
        [XmlElement(ElementName = "amount_ex_moms")]
        public decimal AmountExVAT { get; set; }

        /// <summary>
        /// The VAT amount.
        /// </summary>
        [XmlElement(ElementName = "amount_moms")]
        public decimal AmountVAT { get; set; }

        /// <summary>
        /// Unique API identifyer for a supplier, debitor or ledger account. Will contain either the unique debitor number, eg some number or the LEGACY ID for externally prefixed region specific debitors like NO,DK
        /// </summary>
        [XmlElement(ElementName = "apar_id")]
        public string Apar_id { get; set; }

        /// <summary>
        /// Description has no summary. A missing element leaves it null, while an empty element
        /// gives an empty string.
        /// </summary>
        [XmlElement(ElementName = "description")]
        public string Description { get; set; }

        /// <summary>
        /// Optional tracking value External system document reference key. Will be the same as the voucherno on export Data type: VARCHAR(17).
        /// </summary>
        [XmlElement(ElementName = "ext_inv_ref")]
        public string ExtInvRef { get; set; }

        /// <summary>
        /// Deprecated. Instead view to be extended with the calculated amount_incvat, value attribute should not be used.
        /// </summary>
        [XmlElement(ElementName = "moms_proc")]
        public decimal VATPercent { get; set; }

        /// <summary>
        /// The date that the invoice was sent by the business. Default is current date
        /// </summary>
        [XmlElement(ElementName = "voucher_date")]
        public DateTime VoucherDate { get; set; }

        /// <summary>
        /// An unique invoice number, that is also stored on the Sales Invoice (imported_project) as str_reference (even imported via import interface only).
        /// </summary>
        [XmlElement(ElementName = "voucher_no")]
        public string VoucherNo { get; set; }
    }
}
