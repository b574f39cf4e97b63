/*
 * Stores imported suppliers keyed by company and supplier number, and finds the supplier that best
 * matches given payment identifiers. Import inserts or updates one row, and DeleteAll clears a
 * company's rows except those whose int_nodelete is 1. FindSuitableSupplier loads the company's
 * active suppliers that have a postal giro, bank giro or organisation number. It scores each one
 * in memory with ScoreCompare and returns the highest scorer as a SupplierDtoResult. Each public
 * method uses its own database context.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.ImportedSupplier;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;

namespace ZalsaLio.Infrastructure.ImportedSupplier
{
    public class ImportedSupplierRepository : IImportedSupplierRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedSupplierRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public bool Import(IImportedSupplierDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var item = context.imported_supplier.FirstOrDefault(x => x.int_company == dto.Company && x.str_number == dto.Number);

                if (item == null)
                {
                    item = new EntityFramework.imported_supplier();
                    item.int_company = dto.Company;
                    item.str_number = dto.Number;
                    // time_created is set only for a new row, while time_modified is refreshed on
                    // every import.
                    item.time_created = System.DateTime.Now;
                }

                item.str_organisation_number = dto.OrganizationNumber;
                item.str_bgiro = dto.BankGiro;
                item.str_pgiro = dto.PostGiro;
                item.str_telephone = dto.Telephone;
                item.str_telephone2 = dto.Telephone2;
                item.str_name = dto.Name;
                item.str_our_customer_number = dto.OurCustomerNumber;
                item.time_modified = System.DateTime.Now;
                item.str_mailing_address = dto.MailingAddress;
                item.str_zipcode = dto.ZipCode;
                item.str_city = dto.City;
                item.str_code_of_terms_of_payment = dto.CodeOfTermsPayment;
                item.int_ocr_supplier = dto.OcrSupplier;
                item.str_document = dto.Document;
                item.str_mailing_address2 = dto.MailingAddress2;
                item.str_www = dto.Web;
                item.str_email = dto.Email;
                item.str_preacct = dto.PreAcct;
                item.str_termsofpayment = dto.TermsOfPayment;
                // The boolean is stored as 1 or 0.
                item.int_inactive = dto.Inactive ? 1 : 0;
                item.guid_id = dto.GuidId;

                context.Entry(item).State = item.id == 0
                    ? System.Data.Entity.EntityState.Added
                    : System.Data.Entity.EntityState.Modified;

                context.SaveChanges();
                return true;
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                context.DeleteWhere<EntityFramework.imported_supplier>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }

        public ISupplierDtoResult FindSuitableSupplier(ISupplierFinderDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Only six columns are fetched, and ToList ends the database query. The scoring
                // calls a C# method that the provider cannot translate to SQL, so it runs in
                // memory. Each matching identifier adds 1, so scores range from 0 to 3. For
                // example, a stored giro "123-4567" against an incoming "1234567" scores 1, and a
                // matching organisation number as well raises the score to 2.
                var suppliers = context.imported_supplier.Where(x =>
                  x.int_inactive != 1 &&
                  x.int_company == dto.Company &&
                  (x.str_pgiro != "" ||
                   x.str_bgiro != "" ||
                   x.str_organisation_number != ""))
                    .Select(x => new
                    {
                        x.str_name,
                        x.str_pgiro,
                        x.str_bgiro,
                        x.str_organisation_number,
                        x.str_number,
                        x.str_our_customer_number
                    }).ToList()
                    .Select(x => new
                    {
                        MatchCount = (ScoreCompare(x.str_pgiro, dto.Pgiro)) +
                                     (ScoreCompare(x.str_bgiro, dto.Bgiro)) +
                                     (ScoreCompare(x.str_organisation_number, dto.OrganisationNumber)),
                        Supplier = x
                    });

                // Candidates with no matching identifier are dropped, and if none remain the
                // result is null. Among equal scores, the in-memory sort keeps the order in which
                // the database returned the rows.
                return suppliers
                    .Where(x => x.MatchCount >= 1)
                    .OrderByDescending(x => x.MatchCount)
                    .Select(x => new SupplierDtoResult
                    {
                        SupplierNumber = x.Supplier.str_number,
                        OrganisationNumber = x.Supplier.str_organisation_number,
                        OurCustomerNumber = x.Supplier.str_our_customer_number,
                        Hitcount = x.MatchCount,
                        SupplierName = x.Supplier.str_name
                    }).FirstOrDefault();
            }
        }

        /// <summary>
        /// Scores 1 when both values are present and are equal either as given or after every
        /// hyphen is removed, and 0 otherwise. The comparison is case-sensitive.
        /// </summary>
        private static int ScoreCompare(string a, string b)
        {
            // A blank on either side scores 0, so two empty identifiers never count as a match.
            if (string.IsNullOrEmpty(a) || string.IsNullOrEmpty(b))
            {
                return 0;
            }

            if (a == b)
            {
                return 1;
            }

            if (a.Replace("-", string.Empty) == b.Replace("-", string.Empty))
            {
                return 1;
            }

            return 0;
        }
    }

    /// <summary>
    /// Carries the chosen supplier back to the caller, with Hitcount holding its score of 1 to 3.
    /// </summary>
    public class SupplierDtoResult : ISupplierDtoResult
    {
        public string OrganisationNumber { get; set; }
        public string OurCustomerNumber { get; set; }
        public string SupplierNumber { get; set; }
        public int Hitcount { get; set; }
        public string SupplierName { get; set; }
    }
}
