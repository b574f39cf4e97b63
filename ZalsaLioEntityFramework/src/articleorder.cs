/*
 * Entity for an article order. It holds nullable int references for office, order type, salesman,
 * customer, company and workorder, plus a status and several timestamps. Free-text reference,
 * comment and description fields sit beside receiver details and a customer address block kept as
 * plain strings.
 */
using System;
using System.Data.Entity;
using System.ComponentModel.DataAnnotations;
using System.ComponentModel.DataAnnotations.Schema;

namespace ZalsaLio.EntityFramework {
	public class articleorder {
		public int id { get; set; }
		public Nullable<int> int_office { get; set; }
		public Nullable<int> int_ordertype { get; set; }
		public Nullable<int> int_salesman { get; set; }
		public Nullable<int> int_customer { get; set; }
		public string str_reference { get; set; }
		public string str_comment { get; set; }
		/// <summary>
		/// The same three-level project trio (int_project0..2) also appears on edinote, so both
		/// rows can be matched on these three values.
		/// </summary>
		public Nullable<int> int_project0 { get; set; }
		public Nullable<int> int_project1 { get; set; }
		public Nullable<int> int_project2 { get; set; }
		public string str_receiver { get; set; }
		public string str_receiverphone { get; set; }
		public string str_invoicemarking { get; set; }
		public string str_workingsite { get; set; }
		public string str_invoiceno { get; set; }
		public string str_errordescription { get; set; }
		public string str_measuredescription { get; set; }
		public string str_other { get; set; }
		public string str_assigner { get; set; }
		public string str_jobtype { get; set; }
		/// <summary>
		/// Company name, corporate number and address are stored as text on the order itself rather
		/// than read through int_customer.
		/// </summary>
		public string str_corporateno { get; set; }
		public string str_company { get; set; }
		public string str_address1 { get; set; }
		public string str_address2 { get; set; }
		public string str_postcode { get; set; }
		public string str_city { get; set; }
		public Nullable<int> int_status { get; set; }
		public Nullable<System.DateTime> time_created { get; set; }
		public Nullable<System.DateTime> time_modified { get; set; }
		public Nullable<System.DateTime> time_date { get; set; }
		public Nullable<int> int_company { get; set; }
		/// <summary>
		/// Customer appears twice, as int_customer and int_customer_no; this class does not relate
		/// the two values.
		/// </summary>
		public Nullable<int> int_customer_no { get; set; }
		public Nullable<int> int_salesman_rent { get; set; }
		public Nullable<int> int_workorder { get; set; }
	}
}
