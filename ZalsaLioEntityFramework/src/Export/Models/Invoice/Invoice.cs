/*
 * Describes an invoice for XML serialization with XmlSerializer. Each property is written as a
 * child element whose name is set by its XmlElement attribute, and the repeated lists become
 * sequences of sibling elements.
 */
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ZalsaLio.EntityFramework.Export.Models.Invoice
{
    public class Invoice
    {
        /// <summary>
        /// The element names are spelled out in lowercase so the XML names keep exactly this form
        /// rather than taking the capitalised property names.
        /// </summary>
        [XmlElement(ElementName = "str_type_of_invoice")]
        public string Str_type_of_invoice { get; set; }
        [XmlElement(ElementName = "str_assigner")]
        public string Str_assigner { get; set; }
        [XmlElement(ElementName = "str_invoice_address1")]
        public string Str_invoice_address1 { get; set; }
        [XmlElement(ElementName = "str_invoice_address2")]
        public string Str_invoice_address2 { get; set; }
        [XmlElement(ElementName = "str_invoice_postcode")]
        public string Str_invoice_postcode { get; set; }
        [XmlElement(ElementName = "str_invoice_city")]
        public string Str_invoice_city { get; set; }
        [XmlElement(ElementName = "str_invoice_name")]
        public string Str_invoice_name { get; set; }
        [XmlElement(ElementName = "str_invoicemarking")]
        public string Str_invoicemarking { get; set; }
        /// <summary>
        /// An int property is a value type, so it is always written, as 0 when never set. A null
        /// string property is omitted, because XmlElement is not nullable by default.
        /// </summary>
        [XmlElement(ElementName = "int_manager")]
        public int Int_manager { get; set; }
        [XmlElement(ElementName = "str_manager")]
        public string Str_manager { get; set; }
        [XmlElement(ElementName = "int_buildservice")]
        public int Int_buildservice { get; set; }
        [XmlElement(ElementName = "str_no")]
        public string Str_no { get; set; }
        [XmlElement(ElementName = "str_project")]
        public string Str_project { get; set; }
        [XmlElement(ElementName = "str_pricelist")]
        public string Str_pricelist { get; set; }
        [XmlElement(ElementName = "str_workingsite")]
        public string Str_workingsite { get; set; }
        [XmlElement(ElementName = "str_city")]
        public string Str_city { get; set; }
        [XmlElement(ElementName = "str_invoicetext")]
        public string Str_invoicetext { get; set; }
        [XmlElement(ElementName = "str_ordertext")]
        public string Str_ordertext { get; set; }
        [XmlElement(ElementName = "str_salesman")]
        public string Str_salesman { get; set; }
        /// <summary>
        /// The date is held as a string and written exactly as given, with no date formatting
        /// applied by the serializer.
        /// </summary>
        [XmlElement(ElementName = "time_date")]
        public string Time_date { get; set; }
        [XmlElement(ElementName = "str_profitcentre")]
        public string Str_profitcentre { get; set; }
        [XmlElement(ElementName = "str_paycond")]
        public string Str_paycond { get; set; }
        [XmlElement(ElementName = "str_electronic_reference")]
        public string Str_electronic_reference { get; set; }
        [XmlElement(ElementName = "int_office")]
        public int Int_office { get; set; }
        [XmlElement(ElementName = "str_project_custom3_xmldata")]
        public string Str_project_custom3_xmldata { get; set; }
        /// <summary>
        /// XmlElement on a list writes each item as its own int_timereport element directly under
        /// the invoice, with no wrapping element. The items are strings.
        /// </summary>
        [XmlElement(ElementName = "int_timereport")]
        public List<string> Int_timereport { get; set; }
        /// <summary>
        /// The rows are likewise written as repeated row elements with no wrapper, each one
        /// serialized from a Row object.
        /// </summary>
        [XmlElement(ElementName = "row")]
        public List<Row> Row { get; set; }
    }
}
