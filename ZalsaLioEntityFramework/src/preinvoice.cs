/*
 * EF entity for the preinvoice table. It holds project ids, salesman and assigner, recipient name,
 * address and contact details, status, type, period, pricing, layout and export error fields.
 * Property names are the column names, because no Column attributes are used.
 */
using ZalsaLio.EntityFramework.Queries;
using System;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework
{
    [Table("preinvoice")]
    public class PreInvoice
    {
        public int id { get; set; }
        public int? int_project0 { get; set; }
        public int? int_project1 { get; set; }
        public int? int_project2 { get; set; }
        public int? int_salesman { get; set; }
        public string str_assigner { get; set; }
        public string str_invoice_name { get; set; }
        public string str_invoicemarking { get; set; }
        public string str_invoice_address1 { get; set; }
        public string str_invoice_address2 { get; set; }
        public string str_invoice_postcode { get; set; }
        public string str_invoice_city { get; set; }
        public string str_invoicetext { get; set; }
        public int? int_status { get; set; }
        public int? int_type { get; set; }
        /// <summary>
        /// time_start and time_end are strings, so any comparison of periods on them works on text.
        /// </summary>
        public string time_start { get; set; }
        public string time_end { get; set; }
        public int? int_debitmethod { get; set; }
        public int? int_price { get; set; }
        /// <summary>
        /// int_preinvoice_parent holds the id of another pre-invoice, which lets pre-invoices form
        /// a parent chain.
        /// </summary>
        public int? int_preinvoice_parent { get; set; }
        public string str_no { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
        public string str_pricelist { get; set; }
        public int? int_documentno { get; set; }
        public int? int_buildservice { get; set; }
        public int? int_layout { get; set; }
        public string str_exporterror { get; set; }
        /// <summary>
        /// dec_totalsum is a stored column; this class does not derive it from any lines.
        /// </summary>
        public decimal? dec_totalsum { get; set; }
        public string str_corporateno { get; set; }
        public int? int_nextattester { get; set; }
        /// <summary>
        /// guid_id is a nullable Guid kept alongside the integer id key.
        /// </summary>
        public Guid? guid_id { get; set; }
        public int? int_layoutflags { get; set; }
        public string str_project { get; set; }
        public string str_invoice_phone { get; set; }
        public string str_invoice_mobile { get; set; }
        public string str_invoice_fax { get; set; }
        public string str_invoice_email { get; set; }
    }
}
