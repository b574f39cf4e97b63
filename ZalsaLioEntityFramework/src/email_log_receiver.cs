/*
 * Entity for one receiver of a logged email, with a non-nullable integer status, an optional
 * receiver type, a modified time and an error code and text.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class email_log_receiver {
		public int id { get; set; }
		public int int_email_log_id { get; set; }
		public string str_receiver { get; set; }
		/// <summary>
		/// Non-nullable, so a new receiver starts at status 0 unless the caller sets it.
		/// </summary>
		public int int_status { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public string str_error { get; set; }
		public Nullable<int> int_receiver_type { get; set; }
		public Nullable<int> int_error_code { get; set; }
	}
}
