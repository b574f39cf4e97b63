/*
 * Entity for a contract. It holds header and body text, mail subject and body, and contact
 * details. Term settings cover months, notice and extension. Date strings hold date, start and
 * end, alongside created/modified DateTimes. The contract file itself is stored as bytes with a
 * file name, size, OCR text and a metadata XML string.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class contract {
		public int id { get; set; }
		public Nullable<int> int_company { get; set; }
		public string str_header { get; set; }
		public string str_text { get; set; }
		public string str_customer { get; set; }
		public string str_mailsubject { get; set; }
		public string str_mailbody { get; set; }
		public Nullable<int> int_status { get; set; }
		/// <summary>
		/// time_date, time_start and time_end are strings despite the time_ prefix; only
		/// time_created and time_modified are real DateTime columns.
		/// </summary>
		public string time_date { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public string time_start { get; set; }
		public string time_end { get; set; }
		public Nullable<int> int_contracttype { get; set; }
		/// <summary>
		/// Two number columns exist, str_number and str_no; this class sets neither and keeps no
		/// link between them.
		/// </summary>
		public string str_number { get; set; }
		public Nullable<int> int_contract_months { get; set; }
		public Nullable<int> int_notice { get; set; }
		public Nullable<int> int_extension { get; set; }
		public string str_contactname { get; set; }
		public string str_contactphone { get; set; }
		public string str_contactemail { get; set; }
		public Nullable<int> int_project { get; set; }
		public string str_no { get; set; }
		public string str_notes { get; set; }
		public string str_ocrdata { get; set; }
		/// <summary>
		/// int_filesize is a separate column; nothing here keeps it equal to bin_contract.Length.
		/// </summary>
		public byte[] bin_contract { get; set; }
		public Nullable<int> int_filesize { get; set; }
		public string str_filename { get; set; }
		public string str_supplier_number { get; set; }
		public Nullable<int> int_email { get; set; }
		public string str_name { get; set; }
		public string str_metaxml { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public string str_comments { get; set; }
	}
}
