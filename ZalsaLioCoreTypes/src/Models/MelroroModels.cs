/*
 * Plain data models for a salesman record and a time report entry, holding only settable
 * properties and no behaviour.
 */
using System;

namespace ZalsaLio.Core.Types.Models
{
	public class SalesmanModel
	{
		public int Id { get; set; }
		public string Name { get; set; }
		public string Email { get; set; }
		public string Phone { get; set; }
		public string Mobile { get; set; }
		/// <summary>
		/// CompanyId and IsActive are non-nullable, so they read as 0 and false when never set.
		/// </summary>
		public int CompanyId { get; set; }
		public string Username { get; set; }
		public bool IsActive { get; set; }
		public string IsoLanguage { get; set; }
		public int? PortalAdminUserDbId { get; set; }
		public string PortalAdminUserId { get; set; }
		public int? PortalAdminSubdivisionId { get; set; }
		public string Address1 { get; set; }
		public string Address2 { get; set; }
		public string Postcode { get; set; }
		public string City { get; set; }
		public string Fax { get; set; }
		public string EmployeeNumber { get; set; }
		public string Position { get; set; }
		// mapping
		public string ExternalId { get; set; }
		public string ExternalSystem { get; set; }
	}

	/// <summary>
	/// Every field except Id is nullable, so a report can exist without a workorder, salesman,
	/// date, category or status.
	/// </summary>
	public class TimeReportModel
	{
		public int Id { get; set; }
		public int? WorkorderId { get; set; }
		public int? SalesmanId { get; set; }
		public string Description { get; set; }
		public DateTime? Date { get; set; }
		/// <summary>
		/// Category and Status are plain ints with no enum, so callers must agree on their codes.
		/// </summary>
		public int? Category { get; set; }
		public int? Status { get; set; }
		public string Comment { get; set; }
	}
}
