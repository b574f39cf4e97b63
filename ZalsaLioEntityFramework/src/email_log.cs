/*
 * Entity for one logged outgoing email. It stores subject, HTML and text bodies, sender and an
 * external id, with created, modified and sent times and error code and text. Attachments and
 * receivers are separate entities that point back through int_email_log_id.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class email_log {
		public int id { get; set; }
		public string str_subject { get; set; }
		public string str_html { get; set; }
		public string str_text { get; set; }
		public string str_from { get; set; }
		public string str_external_id { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public Nullable<System.DateTime> time_sent { get; set; }
		/// <summary>
		/// Nullable bool despite the int_ prefix, so it has three states: null, false and true.
		/// </summary>
		public Nullable<bool> int_draft_state { get; set; }
		public Nullable<int> int_error_code { get; set; }
		public string str_error { get; set; }
	}
}
