/*
 * Upserts and clears a company's imported invoice payments in imported_invoice_payment. A payment
 * row is identified by six values: company, document number, row number, payment date as text,
 * reference and payment guid. Only the sum and the no-delete flag change when a match is found.
 * DeleteAll removes the company's rows except those with int_nodelete set to 1. Each method uses
 * its own disposable context.
 */
using ZalsaLio.Core.Infrastructure.ImportedInvoicePayment;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedInvoicePayment
{
    public class ImportedInvoicePaymentRepository : IImportedInvoicePaymentRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedInvoicePaymentRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        public void Import(IImportedInvoicePaymentDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The date is turned into year-month-day text because time_payment_date is
                // compared and stored as a string. The same value is used for both the lookup and
                // a new row, so they match. A null PaymentDate gives null.
                var paymentDate = dto.PaymentDate?.ToString("yyyy-MM-dd");

                // All six values must match; a difference in any one, such as a different row
                // number, creates a separate payment row.
                var entity = db.imported_invoice_payment.FirstOrDefault(x => x.int_company == dto.Company
                    && x.int_documentno == dto.DocumentNo
                    && x.int_rownum == dto.RowNum
                    && x.time_payment_date == paymentDate
                    && x.int_reference == dto.Reference
                    && x.guid_payment == dto.Guid
                );

                // Add new if needed
                if (entity == null)
                {
                    // The six key values are written only on creation, because a found row already
                    // holds them.
                    entity = new EntityFramework.imported_invoice_payment();
                    entity.int_company = dto.Company;
                    entity.int_documentno = dto.DocumentNo;
                    entity.int_rownum = dto.RowNum;
                    entity.time_payment_date = paymentDate;
                    entity.int_reference = dto.Reference;
                    entity.guid_payment = dto.Guid;
                }

                // These two are refreshed on every import, so re-sending a payment with a new sum
                // updates the existing row.
                entity.int_nodelete = dto.NoDelete;
                entity.dec_sum = dto.Sum;

                // Id 0 means the entity is new and is inserted; otherwise it is updated.
                db.Entry(entity).State = entity.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }


        /// <summary>
        /// Deletes all of the company's payments except those flagged int_nodelete = 1.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Delete
                db.DeleteWhere<imported_invoice_payment>(x => (x.int_company == companyId && x.int_nodelete != 1));
            }
        }
    }
}
