/*
 * Writes a document number onto one PreInvoice row found by id. Each call opens its own context
 * from the configured connection string and saves at once, so callers need no setup or call order.
 */
namespace ZalsaLio.Infrastructure.UpdatePreInvoice;
using System.Data.Entity;
using System.Linq;
using Core.SharedKernel.Configuration;
using EntityFramework;

public class UpdatePreInvoiceRepository : IUpdatePreInvoiceRepository
{
    private readonly ISystemOptions _systemOptions;

    public UpdatePreInvoiceRepository(ISystemOptions systemOptions)
    {
        _systemOptions = systemOptions;
    }

    /// <summary>
    /// An unknown writeBackId changes nothing.
    /// </summary>
    public void UpdateDocumentNo(int documentNo, int writeBackId)
    {
        // The context lives for this one call and is disposed when the method returns, so no
        // tracked entity carries over to the next update.
        using var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);

        var projects = db.PreInvoice.FirstOrDefault(x => x.id == writeBackId);
        if (projects != null)
        {
            projects.int_documentno = documentNo;
            // Setting the state explicitly means SaveChanges writes every column of the row.
            db.Entry(projects).State = projects?.id == 0 ? EntityState.Added : EntityState.Modified;
            // Nothing reaches the database before this call.
            db.SaveChanges();
        }
    }
}
