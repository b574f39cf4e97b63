/*
 * Gives each repository an Entities context, either opened from a connection string or passed in
 * so repositories can share one.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public abstract class BaseRepository
    {
        protected Entities db;

        protected BaseRepository(string dsn)
        {
            db = Entities.ConnectToSqlServer(dsn);
        }

        protected BaseRepository(Entities entities)
        {
            db = entities;
        }
    }
}
