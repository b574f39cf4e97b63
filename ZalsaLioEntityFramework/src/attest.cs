/*
 * Entity for an attest record: nullable integer salesman, delegate, reference, status, type and
 * session values, a date, created/modified stamps, and free-text auto, email and hash strings.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class attest {
		public int id { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_delegate { get; set; }
		/// <summary>
		/// Paired with int_type, this forms a type-plus-id reference, in the same way comment
		/// stores int_reference and int_type.
		/// </summary>
		public Nullable<int> int_reference { get; set; }
		public Nullable<int> int_status { get; set; }
		public Nullable<int> int_type { get; set; }
		public Nullable<System.DateTime> time_date { get; set; }
		public Nullable<int> int_sessionid { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public string str_auto { get; set; }
		public string str_email { get; set; }
		public string str_hash { get; set; }
	}
}
