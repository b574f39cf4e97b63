/*
 * Replaces the whole supplier fraud list with a new import. The table is emptied first. Then each
 * adapter row is mapped field by field to a supplier_fraud_list entity and inserted.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.SupplierFraud;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.__SupplierFraud;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.SupplierFraud
{
    public class SupplierFraudRepository : ISupplierFraudRepository
    {
        private readonly ISystemOptions _systemOptions;

        /// <summary>
        /// Creates a new instance of the <see cref="SupplierFraudRepository" /> class.
        /// </summary>
        /// <param name="systemOptions">The system options</param>
        public SupplierFraudRepository(
            ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void ImportSupplierFraud(IEnumerable<IImportSupplierFraudAdapter> supplierFraudList)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // TRUNCATE runs at once as its own command. An empty list therefore leaves the
                // table empty, and a failure later in the loop leaves only the rows already saved.
                entities.Database.ExecuteSqlCommand("TRUNCATE TABLE dbo.supplier_fraud_list");
                foreach (var irow in supplierFraudList)
                {
                    entities.supplier_fraud_list.Add(new supplier_fraud_list
                    {
                        str_supplier_name = irow.CompanyName,
                        str_supplier_company_name = irow.ActualCompanyName,
                        str_organisation_number = irow.CompanyRegistrationNumber,
                        str_bgiro = irow.BankgiroNumber,
                        str_pgiro = irow.PostgiroNumber,
                        str_zip_city = irow.PostalAddress,
                        str_mailing_address = irow.StreetAddress,
                        str_telephone = irow.PhoneNumber,
                        str_fax = irow.FaxNumber
                    });
                    // Saving inside the loop sends each row in its own round trip and commits it
                    // right away, rather than as one batch.
                    entities.SaveChanges();
                }
            }
        }

    }
}
