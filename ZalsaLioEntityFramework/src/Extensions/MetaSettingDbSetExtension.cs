/*
 * Reads a named setting as an integer, with a fallback value.
 */
using System.Data.Entity;
using System.Linq;

namespace ZalsaLio.EntityFramework.Extensions {
    public static class MetaSettingDbSetExtension {
        public static int GetValue(this DbSet<meta_setting> dbset, string name, int defaultvalue) {
            int returnValue = 0;

            // A missing setting gives null and a non-numeric one fails to parse; either way the
            // default is returned.
            var returnString = dbset.Where(x => x.str_property == name).Select(x => x.str_value).FirstOrDefault();
            if(int.TryParse(returnString, out returnValue)) {
                return returnValue;
            }

            return defaultvalue;
        }
    }
}
