/*
 * Stores pre-invoice lines through the entity context supplied by BaseRepository.
 */
using System.Data.Entity;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public interface IPreInvoiceManualLineRepository
    {
        void Add(PreInvoiceLineManual preInvoiceManualLine);
    }

    public class PreInvoiceManualLineRepository : BaseRepository,  IPreInvoiceManualLineRepository
    {
        public PreInvoiceManualLineRepository(string dsn) : base(dsn)
        {
        }

        public PreInvoiceManualLineRepository(Entities entities) : base(entities)
        {
        }

        public void Add(PreInvoiceLineManual preInvoiceManualLine)
        {
            // Each Add commits its own SaveChanges, so a failure partway through a batch leaves
            // the earlier lines stored.
            db.Entry(preInvoiceManualLine).State = System.Data.Entity.EntityState.Added;
            db.SaveChanges();
        }
    }
}
