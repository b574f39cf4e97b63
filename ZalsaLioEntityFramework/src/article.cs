/*
 * Wide entity row for an article that mixes catalogue data with other data on the same row.
 * Catalogue data covers numbers, name, category, unit, buy and sell prices, and supplier. Stock
 * and acquisition data covers storage place, acquisition reference and serial number. Position
 * readings cover latitude, longitude, heading, speed, accuracy and temperature with their
 * timestamps. Bookkeeping data covers a VAT percent and a set of account strings. Nearly every
 * column is nullable, so a new article may leave most of them unset.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class article {
		public int id { get; set; }
		/// <summary>
		/// The article number exists both as text (str_no) and as a nullable int (int_no); nothing
		/// here keeps the two in step.
		/// </summary>
		public string str_no { get; set; }
		public Nullable<int> int_no { get; set; }
		public Nullable<int> int_category { get; set; }
		public string str_name { get; set; }
		public string str_description { get; set; }
		public string str_comment { get; set; }
		public Nullable<int> int_unit { get; set; }
		/// <summary>
		/// Buy and sell prices are separate nullable decimals; this class computes no margin and
		/// enforces no relation between them.
		/// </summary>
		public Nullable<decimal> dec_pricebuy { get; set; }
		public Nullable<decimal> dec_price { get; set; }
		public string str_badge { get; set; }
		public Nullable<int> int_producttype { get; set; }
		public string str_storageplace { get; set; }
		public string str_acquired { get; set; }
		public string str_acquirereference { get; set; }
		public Nullable<int> int_office { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public Nullable<int> int_deleted { get; set; }
		public string str_deletereason { get; set; }
		public string str_serialno { get; set; }
		public Nullable<int> int_type { get; set; }
		public Nullable<int> int_flags { get; set; }
		public Nullable<decimal> dec_consumption { get; set; }
		/// <summary>
		/// Plain nullable decimals, so no range such as -90 to 90 for latitude is checked by this
		/// class.
		/// </summary>
		public Nullable<decimal> dec_latitude { get; set; }
		public Nullable<decimal> dec_longitude { get; set; }
		public Nullable<System.DateTime> time_timestamp { get; set; }
		public Nullable<decimal> dec_heading { get; set; }
		public Nullable<decimal> dec_speed { get; set; }
		public Nullable<System.DateTime> time_received { get; set; }
		/// <summary>
		/// Typed Nullable&lt;int&gt;, unlike the decimal fields around it, so any fractional value
		/// must be rounded before it is stored.
		/// </summary>
		public Nullable<int> dec_accuracy { get; set; }
		public Nullable<int> int_stocklabel { get; set; }
		public Nullable<decimal> dec_temperature { get; set; }
		public Nullable<int> int_supplier { get; set; }
		public string str_image_contenttype { get; set; }
		public string str_voucher_account { get; set; }
		public string str_voucher_counteraccount { get; set; }
		/// <summary>
		/// No range is enforced; whether 25 or 0.25 means twenty-five percent depends on code
		/// outside this class.
		/// </summary>
		public Nullable<decimal> dec_vatpercent { get; set; }
		/// <summary>
		/// The account columns are free strings, one per booking case, and each can be null on its
		/// own.
		/// </summary>
		public string str_salesaccount { get; set; }
		public string str_constructionaccount { get; set; }
		public string str_euaccount { get; set; }
		public string str_euvataccount { get; set; }
		public string str_exportaccount { get; set; }
		public string str_purchaseaccount { get; set; }
		public string str_stockaccount { get; set; }
		public Nullable<int> int_housework { get; set; }
		public Nullable<int> int_houseworktype { get; set; }
	}
}
