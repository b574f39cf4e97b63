/*
 * Writes single columns back to existing PreInvoice rows, either the document number or an export
 * error message. Each method loads the row by primary key in its own context. If no such row
 * exists, the method returns quietly, so callers get no signal that nothing was saved.
 */
using ZalsaLio.Core.Infrastructure.PreInvoice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Data.Entity;

namespace ZalsaLio.Infrastructure.PreInvoice
{
    public class PreInvoiceRepository : IPreInvoiceRepository
    {
        private readonly ISystemOptions _systemOptions;

        public PreInvoiceRepository(
            ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void UpdateDocumentNo(IPreInvoiceUpdateDocumentNo preInvoiceUpdateDocumentNo)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var preInvoice = entities.PreInvoice.Find(preInvoiceUpdateDocumentNo.PreInvoiceId);
                if (preInvoice == null)
                    return;

                preInvoice.int_documentno = preInvoiceUpdateDocumentNo.DocumentNo;
                // Marking the whole entry Modified makes SaveChanges write every column of the
                // row, not only the one just assigned.
                entities.Entry(preInvoice).State = EntityState.Modified;
                entities.SaveChanges();
            }
        }

        public void SetExportError(int id, string message)
        {
            using (var entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                var preInvoice = entities.PreInvoice.Find(id);
                if (preInvoice == null)
                    return;

                preInvoice.str_exporterror = message;
                entities.Entry(preInvoice).State = EntityState.Modified;
                entities.SaveChanges();
            }
        }
    }
}
