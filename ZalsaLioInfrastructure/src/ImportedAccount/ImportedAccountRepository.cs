/*
 * Writes and clears a company's imported accounts in the imported_account table. Import is an
 * upsert keyed on company plus account number, and DeleteAll removes the company's rows except
 * those with int_nodelete set to 1. Each call opens and disposes its own context from the
 * configured connection string, so the class keeps no state between calls beyond the options.
 */
using ZalsaLio.Core.Infrastructure.ImportedAccount;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedAccount
{
    public class ImportedAccountRepository : IImportedAccountRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedAccountRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        public void Import(IImportedAccountDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The company and number pair is the lookup key, so a second import of the same
                // pair updates that row instead of adding another.
                var entity = db.imported_account.FirstOrDefault(x => x.int_company == dto.Company && x.str_number == dto.Number);

                // Add new if needed
                if (entity == null)
                {
                    // Number, company and creation time are set only here, so later imports never
                    // change them.
                    entity = new EntityFramework.ImportedAccount();
                    entity.str_number = dto.Number;
                    entity.int_company = dto.Company;
                    entity.time_created = DateTime.Now;
                }

                entity.str_text = dto.Text;
                entity.time_modified = DateTime.Now;
                entity.int_projectallowed = dto.ProjectAllowed;
                entity.int_profitcentreallowed = dto.ProfitCentreAllowed;
                // The boolean flag is stored as 1 for inactive and 0 for active.
                entity.int_inactive = dto.Inactive ? 1 : 0;
                entity.NoExport = dto.NoExport;

                // A new entity still has Id 0 before saving and is inserted; a found row has a
                // nonzero Id and is updated.
                db.Entry(entity).State = entity.Id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }


        /// <summary>
        /// Removes every row for the company except those flagged int_nodelete = 1.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Delete
                db.DeleteWhere<EntityFramework.ImportedAccount>(x => (x.int_company == companyId && x.int_nodelete != 1));
            }
        }
    }
}
