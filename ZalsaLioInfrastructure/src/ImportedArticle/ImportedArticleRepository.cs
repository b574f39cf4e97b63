/*
 * Upserts and deletes rows of the imported_article table per company and looks up an article's
 * guid_id. Each call opens and disposes its own SQL Server context from the configured connection
 * string, so calls share only the options.
 */
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using ZalsaLio.Core.Infrastructure.ImportedArticle;
using ZalsaLio.Core.SharedKernel.Configuration;
using System;

namespace ZalsaLio.Infrastructure.ImportedArticle
{
    public class ImportedArticleRepository : IImportedArticleRepository
    {
        private readonly ISystemOptions _systemOptions;
        public ImportedArticleRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }
        public bool Import(IImportedArticleDto dto)
        {

            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Upsert keyed on article number and company: a matching row is updated in place,
                // otherwise a new entity gets the two key fields, and both paths then copy the
                // same payload fields.
                var article =
                    entities.imported_article.FirstOrDefault(x => x.str_no == dto.No && x.int_company == dto.CompanyId);
                if (article == null)
                {
                    article = new EntityFramework.ImportedArticle();
                    article.str_no = dto.No;
                    article.int_company = dto.CompanyId;
                }
                article.dec_pricebuy = dto.PriceBuy;
                article.str_name = dto.Name;
                article.int_nodelete = dto.NoDelete;
                article.guid_id = dto.GuidId;
                article.dec_vatpercent = dto.VatPercent;
                article.str_salesaccount = dto.SalesAccount;
                article.str_constructionaccount = dto.ConstructionAccount;
                article.str_euaccount = dto.EuAccount;
                article.str_euvataccount = dto.EuVatAccount;
                article.str_exportaccount = dto.ExportAccount;
                article.str_purchaseaccount = dto.PurchaseAccount;
                article.str_stockaccount = dto.StockAccount;
                article.int_housework = dto.HouseWork;
                article.int_houseworktype = dto.HouseWorkType;
                // A new entity still has id 0, so it is marked Added; a loaded row is marked
                // Modified, which writes every mapped column, not only the changed ones.
                entities.Entry(article).State = article.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                entities.SaveChanges();
                // Returns true whenever no exception escapes; failures surface as exceptions from
                // the query or SaveChanges.
                return true;
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Rows whose int_nodelete is 1 survive this per-company wipe, so flagged articles
                // persist across reimports.
                context.DeleteWhere<EntityFramework.ImportedArticle>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }

        public Guid? GetGuidId(IArticleGuidIdDto dto)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // SingleOrDefault throws when the company holds more than one row with the same
                // article number, and yields the default when there is none.
                return entities.imported_article.Where(a => a.int_company == dto.CompanyId && a.str_no == dto.ArticleNumber).Select(a => a.guid_id).SingleOrDefault();
            }
        }

    }
}
