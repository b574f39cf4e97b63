/*
 * JSON shape of one SympaHR employee record, with property names bound through System.Text.Json
 * attributes. SympaID arrives as text, which the imports parse as a long. EmployeeNumber arrives
 * as a nullable double, which is rounded or formatted wherever a whole number is needed.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.SympaHr.Models
{
	public class Employee
	{
		[JsonPropertyName("sympaID")]
		public string SympaID { get; set; }

		[JsonPropertyName("employeeNumber")]
		public double? EmployeeNumber { get; set; }

		[JsonPropertyName("username")]
		public string Username { get; set; }

		[JsonPropertyName("lastName")]
		public string LastName { get; set; }

		[JsonPropertyName("firstName")]
		public string FirstName { get; set; }

		[JsonPropertyName("phoneNumber")]
		public string PhoneNumber { get; set; }

		[JsonPropertyName("mobileNumber")]
		public string MobileNumber { get; set; }

		[JsonPropertyName("emailaddress")]
		public string EmailAddress { get; set; }

		[JsonPropertyName("managerSympaID")]
		public string ManagerSympaID { get; set; }

		[JsonPropertyName("managerLastName")]
		public string ManagerLastName { get; set; }

		[JsonPropertyName("managerFirstName")]
		public string ManagerFirstName { get; set; }

		[JsonPropertyName("department")]
		public string Department { get; set; }

		[JsonPropertyName("location")]
		public string Location { get; set; }

		[JsonPropertyName("category")]
		public string Category { get; set; }

		[JsonPropertyName("jobtitle")]
		public string JobTitle { get; set; }

		/// <summary>
		/// The parts are joined with one space even when one is null. A missing last name leaves a
		/// trailing space, and both missing give a single space.
		/// </summary>
		public string ManagerFullName => ManagerFirstName + " " + ManagerLastName;

		public string FullName => FirstName + " " + LastName;
	}
}
