/*
 * Entity pairing an email address with a nullable salesman id and a nullable count.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class email {
		public int id { get; set; }
		public string str_email { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_count { get; set; }
	}
}
