/*
 * Entity for an issued certificate. It stores the holder's name and company, and the issuer both
 * as a nullable int_issuer id and as copied first name, last name and company text. It also has an
 * issue time, a comment, a salesman id and a deleted marker.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class certificate {
		public int id { get; set; }
		public string str_firstname { get; set; }
		public string str_lastname { get; set; }
		public string str_company { get; set; }
		public string str_corporateno { get; set; }
		public Nullable<int> int_issuer { get; set; }
		/// <summary>
		/// Issuer names are held as text next to int_issuer, so they keep their stored values even
		/// if the referenced issuer changes.
		/// </summary>
		public string str_issuer_firstname { get; set; }
		public string str_issuer_lastname { get; set; }
		public string str_issuer_company { get; set; }
		public Nullable<System.DateTime> time_issued { get; set; }
		public string str_comment { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
	}
}
