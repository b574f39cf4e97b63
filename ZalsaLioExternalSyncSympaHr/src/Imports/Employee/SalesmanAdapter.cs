/*
 * Presents one SympaHR Employee as an ISalesmanAdapter so the salesman service can read its
 * fields. Each string property builds a new StringAdapterField from the employee on every access.
 * Company is fixed once, at construction, from the company id passed in.
 */
using ZalsaLio.Core.Types.__Salesman;
using ZalsaLio.Core.Types.__Salesman.AdpaterFields;
using ZalsaLio.ExternalSync.SympaHr.Models;

namespace ZalsaLio.ExternalSync.SympaHr.Imports.Employee
{
	public class SalesmanAdapter : ISalesmanAdapter
	{
		private readonly Models.Employee _employee;

		public IAdapterField<string> Name => new StringAdapterField(_employee.FullName);

		/// <summary>
		/// "F0" turns a whole-number double such as 1042.0 into "1042". A null number gives a null
		/// string.
		/// </summary>
		public IAdapterField<string> EmployeeNumber => new StringAdapterField( _employee.EmployeeNumber?.ToString("F0"));

		public IAdapterField<string> Phone => new StringAdapterField(_employee.PhoneNumber);

		public IAdapterField<string> Email => new StringAdapterField(_employee.EmailAddress);

		public IAdapterField<string> Username => new StringAdapterField(_employee.Username);

		public IAdapterField<string> Mobile => new StringAdapterField(_employee.MobileNumber);

		public IAdapterField<string> Supervisor => new StringAdapterField(_employee.ManagerFullName);

		public IAdapterField<int?> Company { get; }

		/// <summary>
		/// The SympaHR category, job title, department and location fill the salesman's group,
		/// salary type, category and first custom field, in that order.
		/// </summary>
		public IAdapterField<string> Group => new StringAdapterField(_employee.Category);

		public IAdapterField<string> SalaryType => new StringAdapterField(_employee.JobTitle);

		public IAdapterField<string> Category => new StringAdapterField(_employee.Department);

		public IAdapterField<string> Custom1 => new StringAdapterField(_employee.Location);

		public SalesmanAdapter(Models.Employee employee, int companyId)
		{
			_employee = employee;

			Company = new NullableIntAdapterField(companyId);
		}
	}
}
