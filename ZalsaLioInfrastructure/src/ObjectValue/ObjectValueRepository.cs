/*
 * Looks up entries of object_value by the name of their owning object_property, turning a stored
 * string into its number and a number back into its string. Each call opens its own database
 * context from the configured connection string and disposes it before returning. The methods
 * share no state beyond the options.
 */
using ZalsaLio.Core.Infrastructure.ObjectValue;
using ZalsaLio.Core.SharedKernel.Configuration;
using System.Linq;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.Infrastructure.ObjectValue
{
    public class ObjectValueRepository : IObjectValueRepository
    {
        private readonly ISystemOptions _systemOptions;

        public ObjectValueRepository(
            ISystemOptions systemOptions)
        {
            _systemOptions = systemOptions;
        }

        /// <summary>
        /// Gets the No from value
        /// </summary>
        /// <param name="propertyName">property name</param>
        /// <param name="value">value</param>
        /// <returns>The No or null</returns>
        public int? GetNoFromValue(string propertyName, string value)
        {
            // Null or empty inputs return null without touching the database.
            if (string.IsNullOrEmpty(value))
                return null;

            if (string.IsNullOrEmpty(propertyName))
                return null;

            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // SelectMany over object_property combined with the id match in Where acts as an
                // inner join. The query has no ordering, so if several values share a name under
                // one property, the number returned is not fixed.
                return db.object_value
                    .SelectMany(v => db.object_property, (v, p) => new { v, p })
                    .Where(h => h.v.int_property == h.p.id
                        && h.p.str_name == propertyName
                        && h.v.str_name == value)
                    .Select(h => h.v.int_no)
                    .FirstOrDefault();
            }
        }

        /// <summary>
        /// Gets the Value from no
        /// </summary>
        /// <param name="propertyName">property name</param>
        /// <param name="no">no</param>
        /// <returns>The Value or null</returns>
        public string GetValueFromNo(string propertyName, int? no)
        {
            if (no == null)
                return null;

            if (string.IsNullOrEmpty(propertyName))
                return null;

            using (var db = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString))
            {
                // Mirrors the lookup above in the other direction, matching on int_no instead of
                // the name.
                return db.object_value
                    .SelectMany(v => db.object_property, (v, p) => new { v, p })
                    .Where(h => h.v.int_property == h.p.id
                        && h.p.str_name == propertyName
                        && h.v.int_no == no)
                    .Select(h => h.v.str_name)
                    .FirstOrDefault();
            }
        }
    }
}
