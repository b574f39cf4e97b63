/*
 * Manages article units, stored as object_value rows under the object_property named
 * "article_unit". Each method first resolves that property's id, falling back to 0 when no such
 * property exists, and then filters object_value by it. MapUnit turns a row into a UnitModel.
 */
using System.Collections.Generic;
using System.Linq;
using ZalsaLio.EntityFramework;
using ZalsaLio.ExternalSync.Also.ImportInvoices.Models.Melroro;
using ZalsaLio.ExternalSync.Also.Interfaces;

namespace ZalsaLio.ExternalSync.Also.ImportInvoices.Repositories
{
    public class UnitRepository : BaseRepository, IUnitRepository
    {
        public UnitRepository(string dsn) : base(dsn)
        {
        }

        public UnitRepository(Entities entities) : base(entities)
        {
        }

        /// <summary>
        /// int_no.Value throws if the row has no number.
        /// </summary>
        private UnitModel MapUnit(object_value obj)
        {
            return new UnitModel()
            {
                No = obj.int_no.Value,
                Name = obj.str_name
            };
        }

        public UnitModel GetByName(string unit)
        {
            var articleUnitPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_unit")?.id ?? 0;

            // Name matching is exact, and null means no such unit exists under the property.
            var unitValue = db.object_value.FirstOrDefault(x => x.int_property == articleUnitPropertyId && x.str_name == unit);
            if (unitValue == null)
            {
                return null;
            }

            return MapUnit(unitValue);
        }

        public UnitModel Add(string unit)
        {
            var articleUnitPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_unit")?.id ?? 0;
            var existingUnits = db.object_value.Where(x => x.int_property == articleUnitPropertyId).ToList();
            var obj = new object_value()
            {
                int_no = (existingUnits.Any() ? existingUnits.Max(x => x.int_no) : 0) + 1,
                int_property = articleUnitPropertyId,
                str_name = unit,
                time_created = System.DateTime.Now,
                time_modified = System.DateTime.Now,
                int_sort = (existingUnits.Any() ? existingUnits.Max(x => x.int_sort) : 0) + 1
            };
            db.object_value.Add(obj);
            // Saving at once means the next Add reads this row when it computes the maximum.
            db.SaveChanges();

            return MapUnit(obj);
        }

        public IEnumerable<UnitModel> ListAll()
        {
            var articleUnitPropertyId = db.object_property.FirstOrDefault(x => x.str_name == "article_unit")?.id ?? 0;

            var unitValues = db.object_value.Where(x => x.int_property == articleUnitPropertyId).ToList();

            return unitValues.Select(x => MapUnit(x)).ToList();
        }
    }
}
