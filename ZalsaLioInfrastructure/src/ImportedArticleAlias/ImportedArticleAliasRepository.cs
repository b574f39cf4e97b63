/*
 * Keeps article aliases per company, customer and article number in SQL Server, using a new Entity
 * Framework context for each call. Import updates or inserts one alias. DeleteAll clears a
 * company's aliases except those flagged to be kept.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.ImportedArticleAlias;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;

namespace ZalsaLio.Infrastructure.ImportedArticleAlias
{
    public class ImportedArticleAliasRepository : IImportedArticleAliasRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedArticleAliasRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public bool Import(IImportedArticleAliasDto dto)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The key is company, customer number and article number, so importing the same
                // triple again updates the existing alias rather than adding a duplicate.
                var tripInvoice = dbContext.imported_article_alias.FirstOrDefault(x => x.int_company == dto.CompanyId && x.str_customer_no == dto.CustomerNumber && x.str_article_no == dto.ArticleNumber);
                if (tripInvoice == null)
                {
                    tripInvoice = new imported_article_alias
                    {
                        int_company = dto.CompanyId,
                        str_customer_no = dto.CustomerNumber,
                        str_article_no = dto.ArticleNumber
                    };
                }

                tripInvoice.str_alias = dto.Alias;
                // The no-delete flag is overwritten on every import, so a later import can clear a
                // flag that was set earlier.
                tripInvoice.int_nodelete = dto.NoDelete;

                dbContext.Entry(tripInvoice).State = tripInvoice.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                dbContext.SaveChanges();
                // The method returns true whenever it completes. A failed save surfaces as an
                // exception, not as false.
                return true;
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Rows whose int_nodelete equals 1 are kept, and all other rows for the company
                // are removed.
                dbContext.DeleteWhere<imported_article_alias>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }
    }
}
