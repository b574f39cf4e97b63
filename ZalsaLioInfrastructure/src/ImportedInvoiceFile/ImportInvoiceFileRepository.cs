/*
 * Stores imported invoice files in imported_invoice_file, one per document number and company.
 * Import inserts the file only when that key is not yet present, and Exists checks the same key,
 * so callers can test first or call Import directly. Each method opens its own context.
 */
using ZalsaLio.Core.Infrastructure.ImportedInvoiceFile;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedInvoiceFile
{
    public class ImportInvoiceFileRepository : IImportedInvoiceFileRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportInvoiceFileRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        public IImportInvoiceFileDtoResult Import(IImportInvoiceFileDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Document number plus company is the key shared with Exists.
                var entity = db.imported_invoice_file.FirstOrDefault(x => x.int_documentno == dto.DocumentNo && x.int_company == dto.Company);

                // Add new if needed
                if (entity == null)
                {
                    // All fields, including the invoice binary, are set only when the row is new.
                    // An existing row gets no new values, so the first stored file is kept and a
                    // re-import does not replace it.
                    entity = new EntityFramework.imported_invoice_file();
                    entity.int_documentno = dto.DocumentNo;
                    entity.int_company = dto.Company;
                    entity.bin_invoice = dto.Invoice;
                }

                // An id of 0 means insert. A found row is marked Modified even though none of its
                // values changed.
                db.Entry(entity).State = entity.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();

                // The result carries nothing, so callers learn only that no exception occurred.
                return new ImportInvoiceFileDtoResult
                {

                };
            }
        }


        /// <summary>
        /// Uses the same key as Import, so a true here means Import would leave the stored file
        /// unchanged.
        /// </summary>
        public bool Exists(IImportInvoiceFileDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Try get
                var entity = db.imported_invoice_file.FirstOrDefault(x => x.int_documentno == dto.DocumentNo && x.int_company == dto.Company);

                //Done
                return entity != null;
            }
        }
    }
}
