/*
 * Reads value-mapping records from the SQL Server database. The Type overload turns each given
 * type's public constant fields into property names and passes them to the string overload. That
 * overload joins object_value to object_property and keeps rows whose property name is in the list
 * and whose XML data contains "mapping". Each call opens a new context from the configured
 * connection string.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.Core.Types.ModelValueMapping;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.ModelValueMapping
{
    public class ModelValueMappingRepository : IModelValueMappingRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ModelValueMappingRepository(ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        public IEnumerable<IModelValueMappingDtoResult> GetValueMappings(params Type[] types)
        {
            // Every public field must be a constant, because GetRawConstantValue throws on a
            // non-constant field; a field const string A = "x" contributes "x".
            var properties = types.SelectMany(x => x.GetFields()).Select(x => x.GetRawConstantValue().ToString()).ToArray();
            return GetValueMappings(properties);
        }

        public IEnumerable<IModelValueMappingDtoResult> GetValueMappings(params string[] properties)
        {
            using (var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // ToList fills the results before the using block disposes the context, so the
                // returned list no longer depends on the connection.
                return context.object_value.Join(context.object_property,
                      value => value.int_property,
                      property => property.id,
                      (value, property) => new { value, property })
                    .Where(h => properties.Contains(h.property.str_name)
                        && h.value.str_xmldata.Contains("mapping"))
                    .Select(h => new ModelValueMappingDtoResult
                    {
                        Xml = h.value.str_xmldata,
                        Property = h.property.str_name,
                        NoValue = h.value.int_no,
                        FieldType = h.property.str_fieldtype,
                        DefaultValue = h.value.str_name
                    }).ToList();
            }
        }
    }
}
