using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	/// <summary>
	/// Entity for a line on an edinote, created only through the internal factory. The factory
	/// copies the note's id into int_edinote and inherits the exclude value from the project. It
	/// zeroes quantities, prices and discount, sets int_nocost to 1, sets strings to empty and
	/// stamps local times.
	/// </summary>
	public class edinote_line {
		public int id { get; set; }
		public Nullable<int> int_edinote { get; set; }
		public string str_article_no { get; set; }
		public string str_name { get; set; }
		public Nullable<decimal> dec_quantity { get; set; }
		public Nullable<decimal> dec_pricebuy { get; set; }
		public string str_unit { get; set; }
		public Nullable<int> int_exclude { get; set; }
		public Nullable<int> int_nocost { get; set; }
		public Nullable<decimal> dec_discount { get; set; }
		public Nullable<int> int_summaryextra { get; set; }
		public Nullable<decimal> dec_price { get; set; }
		public Nullable<decimal> dec_invoicequantity { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }

		/// <summary>
		/// Leaves every field at its type default, unlike the two-argument constructor, which fills
		/// them all.
		/// </summary>
		private edinote_line() {
			
		}

		/// <summary>
		/// edi must not be null because edi.id is read directly; project may be null, which leaves
		/// int_exclude null.
		/// </summary>
		private edinote_line(edinote edi, project project) {
			this.int_edinote = edi.id;
			this.dec_quantity = 0;
			// Strings start as empty rather than null, so callers can append or compare without a
			// null check.
			this.str_article_no = string.Empty;
			this.str_name = string.Empty;
			this.str_unit = string.Empty;
			this.dec_pricebuy = 0;
			this.int_exclude = project?.int_edinote_exclude;
			// The only field defaulted to 1 instead of 0.
			this.int_nocost = 1;
			this.dec_discount = 0;
			this.int_summaryextra = 0;
			this.dec_price = 0;
			this.dec_invoicequantity = 0;
			this.time_created = DateTime.Now;
			this.time_modified = DateTime.Now;
		}

		/// <summary>
		/// Called from edinote.CreateLine; being internal, it is not callable from outside this
		/// assembly.
		/// </summary>
		internal static edinote_line Create(edinote edi, project project) {
			return new edinote_line(edi, project);
		}
	}
}
