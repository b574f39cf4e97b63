/*
 * Entity for a note header from a supplier, with factories that fill defaults before an optional
 * callback runs. Every factory goes through the parameterless constructor, which stamps
 * created/modified with local time and sets int_preinvoice and int_status to 0. The project
 * overload copies the three project levels and the project text. The project-plus-workorder
 * overload adds the workorder id. CreateLine then builds a line bound to this note's current id.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class edinote {
		public int id { get; set; }
		public Nullable<int> int_company { get; set; }
		public string str_suppliername { get; set; }
		public Nullable<System.DateTime> time_date { get; set; }
		public string str_reference { get; set; }
		public string str_ordermarking { get; set; }
		public string str_ordernumber { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<int> int_status { get; set; }
		public Nullable<int> int_supplier { get; set; }
		public Nullable<int> int_workorder { get; set; }
		public Nullable<int> int_project0 { get; set; }
		public Nullable<int> int_project1 { get; set; }
		public Nullable<int> int_project2 { get; set; }
		public Nullable<int> int_preinvoice { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public string str_project { get; set; }

		/// <summary>
		/// Base of the constructor chain; every other constructor ends here, so each new note
		/// starts with status 0 and preinvoice 0.
		/// </summary>
		private edinote() {
			this.time_created = System.DateTime.Now;
			this.time_modified = System.DateTime.Now;
			this.int_preinvoice = 0;
			this.int_status = 0;
		}

		/// <summary>
		/// Runs this(project) first, which in turn runs this(); a null workorder stores 0, not
		/// null, in int_workorder.
		/// </summary>
		private edinote(project project, Workorder workorder) : this(project) {
			this.int_workorder = workorder?.Id ?? 0;
		}

		/// <summary>
		/// A null project gives 0 for all three levels and null for str_project, e.g. Create(null,
		/// null) yields int_project0..2 = 0 and int_workorder = 0.
		/// </summary>
		private edinote(project project) : this() {
			this.int_project0 = project?.int_project0 ?? 0;
			this.int_project1 = project?.int_project1 ?? 0;
			this.int_project2 = project?.int_project2 ?? 0;
			this.str_project = project?.str_project;
		}

		/// <summary>
		/// Reads this.id at call time, so a line created while the note's id is still 0 gets
		/// int_edinote 0.
		/// </summary>
		public edinote_line CreateLine(project project) {
			return edinote_line.Create(this, project);
		}

		/// <summary>
		/// Unlike the other overloads, this one re-stamps time_created and time_modified after the
		/// callback, so any timestamps the callback sets are overwritten.
		/// </summary>
		public static edinote Create(Action<edinote> properties = null) {
			var edinote = new edinote();

			if (properties != null)
				properties(edinote);

			edinote.time_created = DateTime.Now;
			edinote.time_modified = DateTime.Now;

			return edinote;
		}

		/// <summary>
		/// The callback runs last, so it can override the project, workorder, status or timestamps
		/// set by the constructors.
		/// </summary>
		internal static edinote Create(project project, Workorder workorder, Action<edinote> properties = null) {
			var edinote = new edinote(project, workorder);

			if (properties != null)
				properties(edinote);

			return edinote;
		}

		internal static edinote Create(project project, Action<edinote> properties = null) {
			var edinote = new edinote(project);

			if (properties != null)
				properties(edinote);

			return edinote;
		}
	}
}
