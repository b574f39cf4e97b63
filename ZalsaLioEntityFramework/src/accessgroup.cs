/*
 * Entity for an access group: a name, a nullable integer category and nullable created/modified
 * timestamps.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class accessgroup {
		public int id { get; set; }
		public string str_name { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public Nullable<int> int_category { get; set; }
	}
}
