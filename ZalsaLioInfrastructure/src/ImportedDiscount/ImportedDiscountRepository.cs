/*
 * Maintains imported discounts per company in SQL Server, using a new Entity Framework context for
 * each call. Import inserts or updates one discount. The two delete methods remove a company's
 * rows but skip any whose no-delete flag is 1; one of them also requires an expired end date.
 */
using System;
using System.Linq;
using ZalsaLio.Core.Infrastructure.ImportedDiscount;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;

namespace ZalsaLio.Infrastructure.ImportedDiscount
{
    public class ImportedDiscountRepository : IImportedDiscountRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedDiscountRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void DeleteAll(int companyId)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                dbContext.DeleteWhere<imported_discount>(x => 
                    x.int_company == companyId && 
                    x.int_nodelete != 1);
            }
        }

        public void DeleteAllWithExpiredEndingDate(int companyId)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The comparison is strict. With today's date, an end date of today is kept and an
                // end date of yesterday is removed.
                dbContext.DeleteWhere<imported_discount>(x =>
                    x.int_company == companyId &&
                    x.int_nodelete != 1 &&
                    x.date_end < DateTime.Today);
            }
        }

        public bool Import(IImportedDiscountDto dto)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Discounts are matched on article number, company and customer number. These
                // three fields are set only on creation because they form the lookup key.
                var discount = dbContext.imported_discount.FirstOrDefault(x => x.str_article_no == dto.ArticleNumber && x.int_company == dto.Company && x.str_customer_no == dto.CustomerNumber) ?? new imported_discount
                {
                    str_article_no = dto.ArticleNumber,
                    str_customer_no = dto.CustomerNumber,
                    int_company = dto.Company
                };

                // Every other field, including the no-delete flag and the date range, is replaced
                // by the incoming values, so an import fully overwrites the stored discount.
                discount.str_pricelist = dto.PriceList;
                discount.dec_price = dto.Price;
                discount.dec_coverage = dto.Coverage;
                discount.guid_id = dto.GuidId;
                discount.int_nodelete = dto.NoDelete;
                discount.dec_discount = dto.Discount;
                discount.date_start = dto.Start;
                discount.date_end = dto.End;
                // The modification time is stamped with the local server clock when the discount
                // is saved.
                discount.date_modified = DateTime.Now;

                dbContext.Entry(discount).State = discount.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                dbContext.SaveChanges();
                // The method returns true whenever it completes. A failed save throws instead.
                return true;
            }
        }
    }
}
