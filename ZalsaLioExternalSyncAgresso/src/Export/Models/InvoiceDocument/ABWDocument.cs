/*
 * Models the invoice-document index as XmlSerializer types. An ABWDocument root holds a header and
 * a Documents wrapper. Each Document carries its id, type and index values plus a Pages wrapper,
 * and each Page gives a page number and a file name. The nested objects and lists start non-null,
 * so callers fill them by adding items.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.ExternalSync.Agresso.Export.Models.InvoiceDocument
{
    /// <summary>
    /// The ABWDocument index ("DS05") Export.Invoice writes beside the supplier invoice PDFs.
    /// Every element sits in the ABWDocument namespace.
    /// </summary>
    [XmlRoot(Namespace = Ns.Document)]
    [XmlType(Namespace = Ns.Document)]
    public class ABWDocument
    {
        public string Header { get; set; }
        public Documents Documents { get; set; } = new Documents();
    }

    static class Ns
    {
        public const string Document = "http://services.agresso.com/schema/ABWDocument/2005/05/13";
    }

    [XmlType(Namespace = Ns.Document)]
    public class Documents
    {
        /// <summary>
        /// XmlElement on the list writes each item as a repeated Document element directly under
        /// Documents, with no extra array element. Pages does the same with its Page items.
        /// </summary>
        [XmlElement("Document")]
        public List<Document> Document { get; set; } = new List<Document>();
    }

    [XmlType(Namespace = Ns.Document)]
    public class Document
    {
        public string ExternalDocId { get; set; }
        public string DocType { get; set; }
        public string DocIndex1 { get; set; }
        public string DocIndex1OK { get; set; }
        public string DocIndex2 { get; set; }
        public string DocIndex2OK { get; set; }
        public Pages Pages { get; set; } = new Pages();
    }

    [XmlType(Namespace = Ns.Document)]
    public class Pages
    {
        [XmlElement("Page")]
        public List<Page> Page { get; set; } = new List<Page>();
    }

    [XmlType(Namespace = Ns.Document)]
    public class Page
    {
        public string PageNo { get; set; }
        public string Filename { get; set; }
    }
}

// Imported by Export/SupplierInvoiceBlobDtoResult.cs, which uses nothing from it.
namespace ZalsaLio.ExternalSync.Agresso.Export.Models.InternalInvoice { }
