/*
 * Supplier identity fields, all strings: a stated and an actual company name, registration number,
 * bankgiro and postgiro numbers, street and postal addresses, and phone and fax numbers.
 */
namespace ZalsaLio.Core.Types.__SupplierFraud;

public interface IImportSupplierFraudAdapter
{
	string CompanyName                  { get; }
	string ActualCompanyName            { get; }
	string CompanyRegistrationNumber    { get; }
	string BankgiroNumber               { get; }
	string PostgiroNumber               { get; }
	string StreetAddress                { get; }
	string PostalAddress                { get; }
	string PhoneNumber                  { get; }
	string FaxNumber                    { get; }
}
