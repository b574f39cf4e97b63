/*
 * Records imported supplier invoice payments. Import inserts a payment, or updates the one that
 * matches all six identifying fields, and DeleteAll removes a company's rows except those whose
 * int_nodelete is 1. Each method opens its own database context.
 */
using System.Linq;
using ZalsaLio.Core.Infrastructure.ImportedSupplierInvoicePayment;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;

namespace ZalsaLio.Infrastructure.ImportedSupplierInvoicePayment
{
    public class ImportedSupplierInvoicePaymentRepository : IImportedSupplierInvoicePaymentRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedSupplierInvoicePaymentRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void Import(IImportedSupplierInvoicePaymentDto dto)
        {
            // The payment date is matched and stored as text in year-month-day form with hyphens,
            // so it is formatted before the query. A missing date gives null.
            var paymentDate = dto.PaymentDate?.ToString("yyyy-MM-dd");

            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Company, document number, row number, payment date, reference and payment guid
                // together identify a row. A payment that differs in any of them becomes a new
                // row.
                var item = context.imported_supplierinvoice_payment.FirstOrDefault(x =>
                    x.int_company == dto.Company &&
                    x.int_documentno == dto.DocumentNo &&
                    x.int_rownum == dto.RowNum &&
                    x.time_payment_date == paymentDate &&
                    x.int_reference == dto.Reference &&
                    x.guid_payment == dto.Guid);

                if (item == null)
                {
                    item = new EntityFramework.imported_supplierinvoice_payment();
                    item.int_company = dto.Company;
                    item.int_documentno = dto.DocumentNo;
                    item.int_rownum = dto.RowNum;
                    item.time_payment_date = paymentDate;
                    item.int_reference = dto.Reference;
                    item.guid_payment = dto.Guid;
                }

                // Only the no-delete flag, the sum and the subtype change when an existing payment
                // is imported again.
                item.int_nodelete = dto.NoDelete;
                item.dec_sum = dto.Sum;
                item.str_subtype = dto.SubType;

                context.Entry(item).State = item.id == 0
                    ? System.Data.Entity.EntityState.Added
                    : System.Data.Entity.EntityState.Modified;

                context.SaveChanges();
            }
        }

        public void DeleteAll(int companyId)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                context.DeleteWhere<EntityFramework.imported_supplierinvoice_payment>(x => x.int_company == companyId && x.int_nodelete != 1);
            }
        }
    }
}
