/*
 * Entity for a comment that points at another record through int_reference and int_type. It has a
 * category that defaults to 1 and a bool deleted flag that defaults to false. A factory builds
 * comments bound to a Workorder.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class comment {
		public int id { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_reference { get; set; }
		public Nullable<int> int_type { get; set; }
		public Nullable<System.DateTime> time_date { get; set; }
		public string str_comment { get; set; }
		public Nullable<int> int_system { get; set; }
		public Nullable<int> int_notified_email { get; set; }
		public int int_category { get; set; } = 1;
		public bool bit_deleted { get; set; }

		/// <summary>
		/// Leaves int_category at 1 and bit_deleted at false, with every other field unset.
		/// </summary>
		public comment() { }

		/// <summary>
		/// Reads workorder.Id directly, so a null workorder throws NullReferenceException;
		/// time_date uses local time from DateTime.Now.
		/// </summary>
		private comment(Workorder workorder) {
			int_reference = workorder.Id;
			int_type = (int)Core.Types.Enums.CommentType.Workorder;
			time_date = DateTime.Now;
		}

		/// <summary>
		/// Builds the workorder comment first and only then runs the optional callback, so the
		/// callback can override the reference, type or date just set.
		/// </summary>
		internal static comment Create(Workorder workorder, Action<comment> properties = null) {
			var comment = new comment(workorder);

			if (properties != null)
				properties(comment);

			return comment;
		}
	}
}
