/*
 * Maintains imported profit centres keyed by company and code. Import inserts or updates one row,
 * DeleteAll clears a company's rows except those whose int_nodelete is 1, and GetGuidId looks up
 * the stored guid for a code. Each method opens and disposes its own database context.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Infrastructure.ImportedProfitCentre;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;

namespace ZalsaLio.Infrastructure.ImportedProfitCentre
{
    public class ImportedProfitCentreRepository : IImportedProfitCentreRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedProfitCentreRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void Import(IImportedProfitCentreDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var item =
                    context.imported_profitcentre.FirstOrDefault(x => x.int_company == dto.Company && x.str_code == dto.Code);

                if (item == null)
                {
                    item = new imported_profitcentre();
                    item.int_company = dto.Company;
                    item.str_code = dto.Code;
                    // time_created is set only on insert, while time_modified below is refreshed
                    // on every import.
                    item.time_created = DateTime.Now;
                }

                // Only a value of true marks the row inactive; false or no value stores 0.
                item.int_inactive = dto.Inactive == true ? 1 : 0;
                item.guid_id = dto.Guid;
                item.str_name = dto.Name;
                item.time_modified = DateTime.Now;
                // Unlike the creation fields, the no-delete flag is overwritten by every import.
                item.int_nodelete = dto.NoDelete;

                context.Entry(item).State = item.id == 0
                    ? System.Data.Entity.EntityState.Added
                    : System.Data.Entity.EntityState.Modified;

                context.SaveChanges();
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                context.DeleteWhere<EntityFramework.imported_profitcentre>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }

        public Guid? GetGuidId(IProfitCentreGuidIdDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // SingleOrDefault gives the default value when no row matches, and it throws if
                // the company has more than one row with the same code.
                return context.imported_profitcentre.Where(p =>
                        p.int_company == dto.CompanyId &&
                        p.str_code == dto.ProfitCentreNumber)
                    .Select(p => p.guid_id)
                    .SingleOrDefault();
            }
        }
    }
}
