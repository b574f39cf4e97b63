/*
 * Entity row of nullable integer references named for a salesman, an access group, a property and
 * a resource. Each row also has a start and end time, a session id, low and high security values
 * and created/modified stamps.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class access_link {
		public int id { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_accessgroup { get; set; }
		public Nullable<int> int_property { get; set; }
		public Nullable<int> int_resource { get; set; }
		/// <summary>
		/// Both ends of the window are nullable and nothing in this class checks that time_start
		/// comes before time_end.
		/// </summary>
		public Nullable<System.DateTime> time_start { get; set; }
		public Nullable<System.DateTime> time_end { get; set; }
		public Nullable<int> int_sessionid { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public Nullable<int> int_security_low { get; set; }
		public Nullable<int> int_security_high { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
	}
}
