/*
 * Entity for a client. It holds name, corporate number, mobile and notes, plus company, office,
 * status and deleted integers. It also stores an optional image, with its content type kept in a
 * separate string.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class client {
		public int id { get; set; }
		public string str_name { get; set; }
		public string str_corporateno { get; set; }
		public string str_mobile { get; set; }
		public string str_notes { get; set; }
		/// <summary>
		/// Start and end are strings, not DateTime, so this class does no date parsing or ordering
		/// check.
		/// </summary>
		public string time_start { get; set; }
		public string time_end { get; set; }
		public Nullable<int> int_company { get; set; }
		public Nullable<int> int_office { get; set; }
		public Nullable<int> int_status { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public string str_deletereason { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		/// <summary>
		/// Raw image bytes; str_image_contenttype must be set alongside them for the bytes to be
		/// served with the right type.
		/// </summary>
		public byte[] bin_image { get; set; }
		public string str_image_contenttype { get; set; }
	}
}
