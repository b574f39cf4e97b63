/*
 * Profile section of a Soliditet record. It holds employee counts (an exact figure and one per
 * financial statement, five in all), line-of-business and SIC texts and codes, and group, parent
 * and ultimate-parent company details.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class ProfileData {
        public int employeesQuantityExactNumber { get; set; }
        public int employeesQuantityFinancialStatement1 { get; set; }
        public int employeesQuantityFinancialStatement2 { get; set; }
        public int employeesQuantityFinancialStatement3 { get; set; }
        public int employeesQuantityFinancialStatement4 { get; set; }
        public int employeesQuantityFinancialStatement5 { get; set; }
        public string primaryLineOfBusinessText { get; set; }
        public string primaryLineOfBusinessCode { get; set; }
        public string sicText { get; set; }
        public string sictCode { get; set; }
        public string bisnodeBranch { get; set; }
        public int groupRelationshipCode { get; set; }
        public string groupRelationship { get; set; }
        /// <summary>
        /// Fields typed object accept any JSON value; Json.NET fills them with a boxed primitive or
        /// a JToken rather than a typed number or string.
        /// </summary>
        public object ultimateParentCompanyDunsNumber { get; set; }
        public object ultimateParentCompanyRegistrationNumber { get; set; }
        public string ultimateParentCompanyName { get; set; }
        public string ultimateParentCompanyCountryCode { get; set; }
        public object parentCompanyDunsNumber { get; set; }
        public object parentCompanyCountryRegistrationNumber { get; set; }
        public string parentCompanyName { get; set; }
        public string parentCompanyCountryCode { get; set; }
        public object groupEmployeesQuantity { get; set; }
    }
}
