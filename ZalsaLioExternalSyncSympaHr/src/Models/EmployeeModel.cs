/*
 * OData response wrapper whose value array holds the employee records.
 */
using System;
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.SympaHr.Models
{
	public class EmployeeModel
	{
		[JsonPropertyName("@odata.context")]
		public Uri OdataContext { get; set; }

		[JsonPropertyName("value")]
		public Employee[] Value { get; set; }
	}
}
