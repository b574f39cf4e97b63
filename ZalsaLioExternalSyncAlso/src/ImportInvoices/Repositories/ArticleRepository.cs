/*
 * Reads and writes article rows through the Entities context from BaseRepository. Add saves
 * immediately, so each new article is committed on its own. GetByArticleNo returns the first row
 * whose str_no matches exactly, or null if there is none.
 */
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public class ArticleRepository : BaseRepository, IArticleRepository
    {
        public ArticleRepository(string dsn) : base(dsn)
        {
        }

        public ArticleRepository(Entities entities) : base(entities)
        {
        }

        public article Add(article obj)
        {
            db.article.Add(obj);
            db.SaveChanges();
            return obj;
        }

        public article GetByArticleNo(string articleNo)
        {
            return db.article.FirstOrDefault(x => x.str_no == articleNo );
        }
    }
}
