/*
 * Plain entity for an access record: an id, a name, a display name, a category, and nullable
 * integer columns for sort, hidden, system and hide-from-access-group values, which no code here
 * interprets.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class access {
		public int id { get; set; }
		public string str_name { get; set; }
		public string str_displayname { get; set; }
		public Nullable<System.Int32> int_hidefromaccessgroup { get; set; }
		public Nullable<int> int_sort { get; set; }
		public Nullable<int> int_hidden { get; set; }
		public Nullable<int> int_system { get; set; }
		public string str_category { get; set; }
	}
}
