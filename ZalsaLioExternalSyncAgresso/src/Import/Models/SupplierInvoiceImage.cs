using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models
{
    ///// <summary>
    ///// Supplier invoice image.
    ///// Web service view: MelroroVIntSupplierInvoiceImage
    ///// </summary>
    [XmlRoot(ElementName = "AgressoQE")]
    public class SupplierInvoiceImage
    {
        /// <summary>
        /// Identity column for Document Number. When a document is collected from Agresso a unique Document Number is issued. If the document is changed in Agresso the documentno (autoincrement) will be incremented for the document affected. The updated document can then be fetched separatly. Data type: INT IDENTITY SEED 1 INCREMENT 1
        /// </summary>
        [XmlElement(ElementName = "_recno")]
        public string _recno { get; set; }

        /// <summary>
        /// Concatenation of the trans_id and file_guid with a "-" separator.
        /// </summary>
        [XmlElement(ElementName = "_section")]
        public string _section { get; set; }

        /// <summary>
        /// Unique person company ID prefix. If standard - concatenate tab with the account, e.g. 300711000010116070118 and _section 1000. Otherwise concatenate tab with & and then with _section which will be equal to the property from global lookup might be one of the following values : [AP_ID_PERSONNO, AP_ID_INVNO, AP_ID_CUSTNO, AP_ID_FILENO, AP_ID_PROJECT, AP_ID_FOLLOWUP] and then concatenate with the account, e.g. 3007&AP_ID_PERSONNO110001011608118 and _section 1000. Otherwise external/unique company id used to map with an apar_id, e.g. 3007XTD605337 . Data type: VARCHAR(48)
        /// </summary>
        [XmlElement(ElementName = "tab")]
        public string Tab { get; set; }

        /// <summary>
        /// Doc_index_2 has no summary and is taken as plain text. When no Order is set,
        /// XmlSerializer matches elements by name, so it need not sit between doc_index_1 and
        /// doc_index_3 in the view.
        /// </summary>
        [XmlElement(ElementName = "doc_index_2")]
        public string Doc_index_2 {get;set;}

        /// <summary>
        /// Agresso Document type - 3 a supplier invoice. Data type: CHAR(1)
        /// </summary>
        [XmlElement(ElementName = "doc_type")]
        public string Doc_type { get; set; }

        /// <summary>
        /// Doc GUID. For supplier invoice processing it is the unique reference within company = voucher_no. Data type: INT
        /// </summary>
        [XmlElement(ElementName = "doc_guid")]
        public string Doc_guid { get; set; }

        /// <summary>
        /// File GUID. Unique identifyer for the attachment file in an image system like Optical Image System (MIL4). Data type: VARCHAR(15)
        /// </summary>
        [XmlElement(ElementName = "file_guid")]
        public string File_guid {get;set;}

        /// <summary>
        /// Document index value from OCR. Please see the exceed ocr manual for more info. Data type: VARCHAR(50)
        /// </summary>
        [XmlElement(ElementName = "doc_index_1")]
        public string Doc_index_1 {get;set;}

        /// <summary>
        /// Document index value from OCR. Please see the exceed ocr manual for more info. Data type: VARCHAR(50)
        /// </summary>
        [XmlElement(ElementName = "doc_index_3")]
        public string Doc_index_3 {get;set;}

        /// <summary>
        /// Name of the image file. Data type: VARCHAR(100)
        /// </summary>
        [XmlElement(ElementName = "file_name")]
        public string File_name { get; set; }

        /// <summary>
        /// File identifyer, ex: tif. Data type: VARCHAR(5)
        /// </summary>
        [XmlElement(ElementName = "file_suffix")]
        public string File_suffix {get;set;}

        /// <summary>
        /// Format type of the file. Possible values are as per Global lookup FORMATTYPE, ex PDF_PDF. Data type: VARCHAR(30)
        /// </summary>
        [XmlElement(ElementName = "mime_type")]
        public string Mime_type {get;set;}

        /// <summary>
        /// Title has no summary. A missing element leaves it null, so readers must allow for null
        /// as well as empty text.
        /// </summary>
        [XmlElement(ElementName = "title")]
        public string Title {get;set;}
    }
}
