/*
 * Entity for a CRM customer record. It holds corporate number, invoice address and contact fields,
 * comments and important notes. Nine nullable int and nine string custom slots are included, plus
 * salesman and category lists held as single strings.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class crm {
		public int id { get; set; }
		public string str_corporateno { get; set; }
		public string str_assigner { get; set; }
		public string str_invoice_name { get; set; }
		public string str_invoice_address1 { get; set; }
		public string str_invoice_address2 { get; set; }
		public string str_invoice_postcode { get; set; }
		public string str_invoice_city { get; set; }
		public string str_invoice_phone { get; set; }
		public string str_invoice_mobile { get; set; }
		public string str_invoice_fax { get; set; }
		public string str_invoice_email { get; set; }
		public string str_comment { get; set; }
		public Nullable<int> int_status { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		/// <summary>
		/// Custom integers run from int_custom1 to int_custom9 and are unrelated columns; their
		/// meaning is set outside this class.
		/// </summary>
		public Nullable<int> int_custom1 { get; set; }
		public Nullable<int> int_company { get; set; }
		public string str_no { get; set; }
		public string str_web { get; set; }
		public string str_email { get; set; }
		public string str_importantnotes { get; set; }
		public Nullable<int> int_custom2 { get; set; }
		public Nullable<int> int_custom3 { get; set; }
		public Nullable<int> int_custom4 { get; set; }
		public Nullable<int> int_custom5 { get; set; }
		public Nullable<int> int_custom6 { get; set; }
		public Nullable<int> int_custom7 { get; set; }
		public Nullable<int> int_custom8 { get; set; }
		public Nullable<int> int_custom9 { get; set; }
		/// <summary>
		/// Nine free-text slots matching the nine custom integers; each can be null independently.
		/// </summary>
		public string str_customtext1 { get; set; }
		public string str_customtext2 { get; set; }
		public string str_customtext3 { get; set; }
		public string str_customtext4 { get; set; }
		public string str_customtext5 { get; set; }
		public string str_customtext6 { get; set; }
		public string str_customtext7 { get; set; }
		public string str_customtext8 { get; set; }
		public string str_customtext9 { get; set; }
		/// <summary>
		/// Lists are kept as single strings, so any separator and parsing is done by code outside
		/// this class.
		/// </summary>
		public string str_salesmanlist { get; set; }
		public string str_categorylist { get; set; }
		public string str_invoiceinfo { get; set; }
		public Nullable<int> int_preinvoicelayout { get; set; }
	}
}
