/*
 * Upserts and clears a company's imported currencies in imported_currency, matching rows on
 * currency code plus company. Import overwrites the company, code, no-delete flag and guid on
 * every call and sets the creation time only on insert. DeleteAll spares rows whose int_nodelete
 * is 1. Each method uses its own short-lived context.
 */
using ZalsaLio.Core.Infrastructure.ImportedCurrency;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedCurrency
{
    public class ImportedCurrencyRepository : IImportedCurrencyRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedCurrencyRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        public bool Import(IImportedCurrencyDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The code and company pair identifies a currency, so re-importing one refreshes
                // its row.
                var entity = db.imported_currency.FirstOrDefault(x => x.str_code == dto.Code && x.int_company == dto.Company);

                // Add new if needed
                if (entity == null)
                {
                    entity = new EntityFramework.imported_currency();
                    entity.time_created = System.DateTime.Now;
                }

                entity.int_company = dto.Company;
                entity.time_modified = System.DateTime.Now;
                // The no-delete flag is taken from the import each time, so a later import can
                // clear protection that DeleteAll would otherwise respect.
                entity.int_nodelete = dto.NoDelete;
                entity.guid_id = dto.GuidId;
                entity.str_code = dto.Code;

                // Id 0 marks an entity not yet stored, which is inserted; any other Id is updated.
                db.Entry(entity).State = entity.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();

                // Returns true whenever SaveChanges does not throw; failures come out as
                // exceptions, never as false.
                return true;
            }
        }


        public void DeleteAll(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Delete
                db.DeleteWhere<imported_currency>(x => (x.int_company == companyId && x.int_nodelete != 1));
            }
        }
    }
}
