/*
 * Stores and lists preinvoice_line_manual rows through the context from BaseRepository.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public class PreInvoiceManualLineRepository : BaseRepository, IPreInvoiceManualLineRepository
    {
        public PreInvoiceManualLineRepository(string dsn) : base(dsn)
        {
        }

        public PreInvoiceManualLineRepository(Entities entities) : base(entities)
        {
        }

        public PreInvoiceLineManual Add(PreInvoiceLineManual obj)
        {
            // Saving right after adding commits each line individually rather than in a batch.
            db.preinvoice_line_manual.Add(obj);
            db.SaveChanges();
            return obj;
        }

        public IEnumerable<PreInvoiceLineManual> ListAll()
        {
            // Loads the whole table into memory with no filter.
            return db.preinvoice_line_manual.ToList();
        }
    }
}
