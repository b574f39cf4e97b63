using System.Xml.Serialization;

namespace ZalsaLio.EntityFramework.Export.Models.Workorder
{
    /// <summary>
    /// A queued work order's str_data (workorderview columns, as SyncId writes them) read back by
    /// Export.Workorder. Every field is text, as the exporter writes or parses it.
    /// </summary>
    public class Workorder
    {
        [XmlElement(ElementName = "id")]
        public string Id { get; set; }
        [XmlElement(ElementName = "str_no")]
        public string Str_no { get; set; }
        [XmlElement(ElementName = "str_workingsite")]
        public string Str_workingsite { get; set; }
        [XmlElement(ElementName = "str_project")]
        public string Str_project { get; set; }
        [XmlElement(ElementName = "int_manager")]
        public string Int_manager { get; set; }
        [XmlElement(ElementName = "int_status")]
        public string Int_status { get; set; }
        [XmlElement(ElementName = "time_created")]
        public string Time_created { get; set; }
        [XmlElement(ElementName = "time_modified")]
        public string Time_modified { get; set; }
        [XmlElement(ElementName = "int_custom2")]
        public string Int_custom2 { get; set; }
        [XmlElement(ElementName = "int_custom3")]
        public string Int_custom3 { get; set; }
        [XmlElement(ElementName = "int_custom5")]
        public string Int_custom5 { get; set; }
    }
}

// Imported by Export/SupplierInvoiceBlobDtoResult.cs, which uses nothing from it.
namespace ZalsaLio.EntityFramework.Export.Models.InternalInvoice { }
