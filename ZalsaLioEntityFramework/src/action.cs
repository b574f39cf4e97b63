/*
 * Entity describing an action entry: list name, name, icon, display text, description, an onclick
 * string and an app-browser link, with nullable integer sort, web, mobile, app-browser and deleted
 * values.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class action {
		public int id { get; set; }
		public string str_listname { get; set; }
		public string str_name { get; set; }
		public string str_icon { get; set; }
		public string str_displayname { get; set; }
		public string str_description { get; set; }
		/// <summary>
		/// Kept as free text, not as an integer id, so nothing here ties it to rows of the access
		/// entity.
		/// </summary>
		public string str_access { get; set; }
		public Nullable<int> int_sort { get; set; }
		public Nullable<int> int_web { get; set; }
		public Nullable<int> int_mobile { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public string str_onclick { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public Nullable<int> int_appbrowser { get; set; }
		public string str_appbrowserhref { get; set; }
	}
}
