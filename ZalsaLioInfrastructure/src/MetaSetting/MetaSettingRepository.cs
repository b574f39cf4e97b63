/*
 * Reads and writes named settings stored as property/value rows in SQL Server, opening a new
 * Entity Framework context for each call. The read methods map rows into MetaSettingDtoResult
 * objects. Save inserts the property if it is missing, otherwise updates its value, and returns
 * the saved state in the same shape. Every result is fully built before the context is disposed.
 */
using System;
using ZalsaLio.Core.Infrastructure.MetaSetting;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.Infrastructure.MetaSetting
{
    /// <summary>
    /// A plain data carrier that returns setting rows to callers without exposing the entity type.
    /// </summary>
    public class MetaSettingDtoResult : IMetaSettingDtoResult
    {
        public string Property { get; set; }
        public string Value { get; set; }
        public DateTime Modified { get; set; }
    }

    public class MetaSettingRepository : IMetaSettingRepository
    {
        private readonly ISystemOptions _systemOptions;

        public MetaSettingRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public IMetaSettingDtoResult GetProperty(string property)
        {
            using (Entities dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                meta_setting metaSetting = dbContext.meta_setting.FirstOrDefault(x => x.str_property == property);
                // A missing property yields null. A row with no modification time reports
                // DateTime.MinValue through GetValueOrDefault.
                return metaSetting == null ? null : new MetaSettingDtoResult
                {
                    Modified = metaSetting.time_modified.GetValueOrDefault(),
                    Property = metaSetting.str_property,
                    Value = metaSetting.str_value
                };
            }
        }

        public IEnumerable<IMetaSettingDtoResult> GetProperties(string prefix)
        {
            using (Entities dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // The prefix filter runs in the database. The first ToList loads the rows so that
                // the projection runs in memory. The final ToList builds the whole result before
                // the using block disposes the context, so callers never enumerate a closed
                // context.
                return dbContext.meta_setting.Where(x => x.str_property.StartsWith(prefix)).ToList().Select(x =>
                {
                    return new MetaSettingDtoResult
                    {
                        Modified = x.time_modified.GetValueOrDefault(),
                        Property = x.str_property,
                        Value = x.str_value
                    };
                }).ToList();
            }
        }

        public IMetaSettingDtoResult Save(IMetaSettingDto dto)
        {
            using (Entities dbContext = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Field type, description and creation time are set only when the property is
                // first created. Saving an existing property changes just its value and
                // modification time.
                meta_setting metaSetting = dbContext.meta_setting.FirstOrDefault(x => x.str_property == dto.Property) ??
                                                new meta_setting
                                                {
                                                    int_fieldtype = dto.FieldType,
                                                    str_description = dto.Description,
                                                    str_property = dto.Property,
                                                    time_created = DateTime.Now
                                                };

                metaSetting.str_value = dto.Value;
                metaSetting.time_modified = DateTime.Now;

                // An id of zero means the setting is new and is inserted; otherwise the found row
                // is updated.
                dbContext.Entry(metaSetting).State = metaSetting.id == 0 ? System.Data.Entity.EntityState.Added : System.Data.Entity.EntityState.Modified;
                dbContext.SaveChanges();

                // The result is built from the entity after saving, so it carries the timestamp
                // that was just written.
                return new MetaSettingDtoResult
                {
                    Modified = metaSetting.time_modified.GetValueOrDefault(),
                    Property = metaSetting.str_property,
                    Value = metaSetting.str_value
                };
            }
        }
    }
}
