/*
 * Keeps a company's imported price lists in imported_pricelist, keyed on company plus price list
 * number. Import upserts and always refreshes the name and note. ImportIfMissing inserts only when
 * the key is absent and reports whether it did. DeleteAll removes the company's rows except those
 * with int_nodelete equal to 1. In both import paths the no-delete flag is written only when a row
 * is created, so a later import cannot change whether DeleteAll spares that list.
 */
using ZalsaLio.Core.Infrastructure.ImportedPriceList;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using ZalsaLio.EntityFramework.Extensions;
using System.Linq;

namespace ZalsaLio.Infrastructure.ImportedPriceList
{
    public class ImportedPriceListRepository : IImportedPriceListRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ImportedPriceListRepository(
            ISystemOptions systemOptions
        )
        {
            this._systemOptions = systemOptions;
        }

        public void Import(IImportedPriceListDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Company and number together identify a price list.
                var entity = db.imported_pricelist.FirstOrDefault(x => x.int_company == dto.Company && x.str_no == dto.No);

                // Add new if needed
                if (entity == null)
                {
                    entity = new EntityFramework.imported_pricelist();
                    entity.int_company = dto.Company;
                    entity.str_no = dto.No;
                    // Set only on creation; later imports leave the existing flag as it is.
                    entity.int_nodelete = dto.NoDelete;
                }

                // Name and note are overwritten on every import, new or existing.
                entity.str_name = dto.Name;
                entity.str_note = dto.Note;

                // An entity with id 0 has not been stored and is inserted; otherwise it is
                // updated.
                db.Entry(entity).State = entity.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                db.SaveChanges();
            }
        }


        /// <summary>
        /// Unlike Import, this never touches an existing row. It returns false when the company and
        /// number are already present, and true after inserting a new row with all five fields from
        /// the import.
        /// </summary>
        public bool ImportIfMissing(IImportedPriceListDto dto)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Try get
                var entity = db.imported_pricelist
                    .Any(x => x.int_company == dto.Company && x.str_no == dto.No);

                // Return false if already exists
                if (entity)
                    return false;

                // Add
                db.imported_pricelist.Add(new imported_pricelist()
                {
                    int_company = dto.Company,
                    str_no = dto.No,
                    str_name = dto.Name,
                    str_note = dto.Note,
                    int_nodelete = dto.NoDelete
                });

                // Save
                db.SaveChanges();
                // True means a row was added by this call.
                return true;
            }
        }

        /// <summary>
        /// Deletes all of the company's price lists except those flagged int_nodelete = 1.
        /// </summary>
        public void DeleteAll(int companyId)
        {
            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Delete
                db.DeleteWhere<imported_pricelist>(x => (x.int_company == companyId && x.int_nodelete != 1));
            }
        }
    }
}
