/*
 * Entity linking article and salary-type numbers from an import, stored as text, to local nullable
 * int article and salary-type ids within a company.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class article_imported_link {
		public int id { get; set; }
		public Nullable<int> int_company { get; set; }
		public string str_imported_articleno { get; set; }
		public Nullable<int> int_article { get; set; }
		public string str_imported_salaryarticleno { get; set; }
		public Nullable<int> int_salarytype { get; set; }
	}
}
