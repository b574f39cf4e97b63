/*
 * Adds, updates and deletes imported price rows. Each method opens its own database context from
 * the configured connection string, so no state is kept between calls. Import finds a row by
 * company, truncated number and price list, creates it if it is absent, overwrites the price
 * fields and saves at once. The delete methods remove rows by company, by expired end date or by
 * price list name, and each of them keeps rows whose int_nodelete equals 1.
 */
using ZalsaLio.Core.Infrastructure.ImportedPrice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Linq;
using ZalsaLio.Core.Types.Extensions.String.Truncate;

namespace ZalsaLio.Infrastructure.ImportedPrice
{
    public class ImportedPriceRepository : IImportedPriceRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedPriceRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public bool Import(IImportedPriceDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The lookup key is cut to 20 characters, so a longer incoming number still finds
                // the row stored under its truncated form.
                var no = dto.No.Truncate(20);
                var item = context.imported_price.FirstOrDefault(x =>
                    x.int_company == dto.Company &&
                    x.str_no == no &&
                    x.str_pricelist == dto.PriceList);

                if (item == null)
                {
                    item = new EntityFramework.imported_price();
                    item.int_company = dto.Company;
                    item.str_no = dto.No.Truncate(20);
                    item.str_pricelist = dto.PriceList;
                    // int_nodelete is written only when the row is created, and later imports
                    // leave the stored flag as it is.
                    item.int_nodelete = dto.NoDelete;
                }

                item.dec_price = dto.Price;
                item.guid_id = dto.Guid;
                item.date_start = dto.Start;
                item.date_end = dto.End;
                item.date_modified = DateTime.Now;

                // This is evaluated before the state is forced to Modified below, because after
                // that the tracker would report a change for any existing row. An existing row
                // therefore counts only if its loaded values differ from the new ones, and a new
                // row (id still 0) always counts.
                var result = item.id == 0 || context.ChangeTracker.HasChanges();

                // An id of 0 means the entity was built above and has no database key yet, so it
                // is inserted. Otherwise the loaded row is updated.
                context.Entry(item).State = item.id == 0
                    ? System.Data.Entity.EntityState.Added
                    : System.Data.Entity.EntityState.Modified;

                context.SaveChanges();

                return result;
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                context.DeleteWhere<EntityFramework.imported_price>(x => x.int_nodelete != 1 && x.int_company == companyId);
            }
        }

        public void DeleteAllWithExpiredEndingDate(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The end date must be strictly before today, so a price ending today is kept and
                // one that ended yesterday is deleted.
                context.DeleteWhere<EntityFramework.imported_price>(x => x.int_company == companyId && x.int_nodelete != 1 && x.date_end < DateTime.Today);
            }
        }

        public void DeleteByPriceListName(params string[] priceLists)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                foreach (var priceList in priceLists)
                {
                    // One delete runs for each name in the same context, and an empty argument
                    // list deletes nothing.
                    context.DeleteWhere<EntityFramework.imported_price>(x => x.int_nodelete != 1 && x.str_pricelist.Equals(priceList, StringComparison.OrdinalIgnoreCase));
                }
            }
        }
    }
}
