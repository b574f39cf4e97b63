/*
 * Reads every workorder row through the context supplied by BaseRepository.
 */
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.Interfaces;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public class WorkorderRepository : BaseRepository, IWorkorderRepository
    {
        public WorkorderRepository(string dsn) : base(dsn)
        {
        }

        public WorkorderRepository(Entities entities) : base(entities)
        {
        }

        public IEnumerable<Workorder> ListAll()
        {
            // ToList loads the whole table into memory when called.
            return db.Workorder.ToList();
        }
    }
}
