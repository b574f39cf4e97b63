/*
 * Persists imported customer invoices for a company. It upserts invoice rows keyed on company,
 * document number, three project segments and a guid, and deletes the company's rows that are not
 * protected. It also stores invoice file bytes in a separate table keyed only on company and
 * document number. Each method opens and disposes its own SQL Server context from the configured
 * connection string, so calls share no tracked state.
 */
using ZalsaLio.Core.Infrastructure.ImportedInvoice;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.Extensions.DateTime.ToNullableDateString;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedInvoice
{
    public class ImportedInvoiceRepository : IImportedInvoiceRepository
    {
        private readonly ISystemOptions _systemOptions;
        public ImportedInvoiceRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void Import(IImportedInvoiceDto dto)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The match includes guid_id, so the same document and project segments under a
                // different guid produce a new row rather than an update.
                var recordToImport = context.imported_invoice.FirstOrDefault(x =>
                    x.int_project0 == dto.Project0
                    && x.int_project1 == dto.Project1
                    && x.int_project2 == dto.Project2
                    && x.int_company == dto.CompanyId
                    && x.int_documentno == dto.DocumentNo
                    && x.guid_id == dto.Guid
                    );

                // Key fields are written only on a new row; an existing row already holds them,
                // since they were part of the match.
                if (recordToImport == null)
                {
                    recordToImport = new EntityFramework.imported_invoice();
                    recordToImport.int_company = dto.CompanyId;
                    recordToImport.int_documentno = dto.DocumentNo;
                    recordToImport.int_project0 = dto.Project0;
                    recordToImport.int_project1 = dto.Project1;
                    recordToImport.int_project2 = dto.Project2;
                    recordToImport.guid_id = dto.Guid;
                }
                recordToImport.int_nodelete = dto.NoDelete;
                // A due date that DateTime.TryParse understands is rewritten in the current
                // culture's short date format; anything else, including null, is stored unchanged,
                // so a text like 'n/a' stays as is.
                recordToImport.str_due_date = DateTime.TryParse(dto.DueDate, out var dateTime)
                    ? dateTime.ToShortDateString()
                    : dto.DueDate;
                recordToImport.str_project = dto.Project;
                recordToImport.int_canceled = dto.Canceled;
                recordToImport.dec_invoice_total = dto.InvoiceTotal;
                recordToImport.dec_sum = dto.Sum;
                recordToImport.dec_total = dto.Total;
                recordToImport.time_paid = dto.Paid.ToNullableDateString();
                // A null InvoiceDate becomes DateTime.MinValue through GetValueOrDefault, so it is
                // stored as that date's short string rather than as null.
                recordToImport.time_invoicedate = dto.InvoiceDate.GetValueOrDefault().ToShortDateString();
                recordToImport.str_invoicetype = dto.InvoiceType;
                recordToImport.str_customername = dto.CustomerName;
                // A new entity still has id 0 and is inserted; a loaded one is marked Modified, so
                // all mapped columns are written.
                context.Entry(recordToImport).State = recordToImport.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                context.SaveChanges();
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Rows whose int_nodelete is 1 are kept; every other row of the company is
                // targeted.
                context.DeleteWhere<EntityFramework.imported_invoice>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }
        public bool FileExists(int companyId, int documentNo)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Only company and document number identify a file; project segments and guid play
                // no part here.
                return context.imported_invoice_file.Where(f => f.int_company == companyId && f.int_documentno == documentNo).Any();
            }
        }

        public void SaveFile(int companyId, int documentNo, byte[] bytes)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Always inserts a new row; it does not check for an existing file itself.
                var toSave = new EntityFramework.imported_invoice_file
                {
                    int_company = companyId,
                    int_documentno = documentNo,
                    bin_invoice = bytes
                };
                context.Entry(toSave).State = System.Data.Entity.EntityState.Added;
                context.SaveChanges();
            }
        }
    }
}
