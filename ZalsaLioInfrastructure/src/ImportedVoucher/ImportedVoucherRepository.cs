/*
 * Writes voucher rows into two Entity Framework tables, ImportedVoucher and ImportedVoucherAll,
 * and clears them per company. Each method opens its own Entities context from the configured
 * connection string and disposes it at the end of its using block, so calls share nothing except
 * the options object. Import and ImportAll perform an upsert: they look for a row matching six key
 * fields, create one if none is found, overwrite the remaining fields from the DTO, and save it as
 * either an insert or an update depending on its Id. DeleteAll and DeleteAllRaw remove a company's
 * rows from their table, except the rows whose NoDelete is 1.
 */
using ZalsaLio.Core.Infrastructure.ImportedVouchers;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedVoucher
{
    public class ImportedVoucherRepository : IImportedVoucherRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedVoucherRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public void Import(IImportedVoucherDto dto)
        {
            using (Entities entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The match uses all six key fields together. If several rows share that key,
                // FirstOrDefault returns only one of them to update, and it returns null when none
                // matches.
                EntityFramework.ImportedVoucher? importedVoucher = entities.ImportedVoucher.FirstOrDefault(x => x.DocumentNumber == dto.DocumentNo
                    && x.Type == dto.Type
                    && x.AccountNumber == dto.AccountNumber
                    && x.RowId == dto.Row
                    && x.CompanyId == dto.Company
                    && x.int_verification == dto.Verification);

                // The key fields are set only on a newly created row, because a found row already
                // matches them. A new entity keeps the default Id of 0.
                importedVoucher ??= new EntityFramework.ImportedVoucher
                {
                    DocumentNumber = dto.DocumentNo,
                    Type = dto.Type,
                    AccountNumber = dto.AccountNumber,
                    RowId = dto.Row,
                    CompanyId = dto.Company,
                    int_verification = dto.Verification
                };

                // Every non-key field is overwritten on each call, so a null value in the DTO
                // replaces whatever was stored.
                importedVoucher.Date = dto.Date;
                importedVoucher.Info = dto.Info;
                importedVoucher.Sum = dto.Sum;
                importedVoucher.Project0 = dto.Project0;
                importedVoucher.Project1 = dto.Project1;
                importedVoucher.Project2 = dto.Project2;
                importedVoucher.YearId = dto.YearId;
                importedVoucher.Deleted = dto.Deleted;
                importedVoucher.Project = dto.Project;
                importedVoucher.Dimension3 = dto.Dim3;
                importedVoucher.Dimension4 = dto.Dim4;
                importedVoucher.Dimension5 = dto.Dim5;
                importedVoucher.Dimension6 = dto.Dim6;
                importedVoucher.Dimension7 = dto.Dim7;
                importedVoucher.str_verification = dto.StrVerification;
                importedVoucher.Guid = dto.Guid;
                importedVoucher.ReferenceType = dto.ReferenceType;
                importedVoucher.Debit = dto.Debit;
                importedVoucher.Credit = dto.Credit;

                // An Id of 0 means the row was created above, so it is marked Added and inserted.
                // A found row is marked Modified and updated. For example, the first call with a
                // given key inserts a row, and a second call with the same key finds that row and
                // updates it in place.
                entities.Entry(importedVoucher).State = importedVoucher.Id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                entities.SaveChanges();
            }
        }

        /// <summary>
        /// Works the same way as Import but against ImportedVoucherAll. It does not copy
        /// ReferenceType, Debit or Credit, so those values are not taken from the DTO here.
        /// </summary>
        public void ImportAll(IImportedVoucherDto dto)
        {
            using (Entities entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                EntityFramework.ImportedVoucherAll? importedVoucher = entities.ImportedVoucherAll.FirstOrDefault(x => x.DocumentNumber == dto.DocumentNo
                    && x.Type == dto.Type
                    && x.AccountNumber == dto.AccountNumber
                    && x.RowId == dto.Row
                    && x.CompanyId == dto.Company
                    && x.int_verification == dto.Verification);

                importedVoucher ??= new EntityFramework.ImportedVoucherAll
                {
                    DocumentNumber = dto.DocumentNo,
                    Type = dto.Type,
                    AccountNumber = dto.AccountNumber,
                    RowId = dto.Row,
                    CompanyId = dto.Company,
                    int_verification = dto.Verification
                };

                importedVoucher.Date = dto.Date;
                importedVoucher.Info = dto.Info;
                importedVoucher.Sum = dto.Sum;
                importedVoucher.Project0 = dto.Project0;
                importedVoucher.Project1 = dto.Project1;
                importedVoucher.Project2 = dto.Project2;
                importedVoucher.YearId = dto.YearId;
                importedVoucher.Deleted = dto.Deleted;
                importedVoucher.Project = dto.Project;
                importedVoucher.Dimension3 = dto.Dim3;
                importedVoucher.Dimension4 = dto.Dim4;
                importedVoucher.Dimension5 = dto.Dim5;
                importedVoucher.Dimension6 = dto.Dim6;
                importedVoucher.Dimension7 = dto.Dim7;
                importedVoucher.str_verification = dto.StrVerification;
                importedVoucher.Guid = dto.Guid;

                entities.Entry(importedVoucher).State = importedVoucher.Id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                entities.SaveChanges();
            }
        }

        /// <summary>
        /// Removes the company's ImportedVoucher rows through the DeleteWhere extension, keeping
        /// any row whose NoDelete equals 1.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            using (Entities entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                entities.DeleteWhere<EntityFramework.ImportedVoucher>(x => x.CompanyId == companyId && x.NoDelete != 1);
            }
        }

        /// <summary>
        /// Applies the same company filter and NoDelete exception to ImportedVoucherAll, the table
        /// that ImportAll fills.
        /// </summary>
        public void DeleteAllRaw(int companyId)
        {
            using (Entities entities = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                entities.DeleteWhere<EntityFramework.ImportedVoucherAll>(x => x.CompanyId == companyId && x.NoDelete != 1);
            }
        }
    }
}
