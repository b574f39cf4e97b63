/*
 * Looks up a setting by name in a list of meta_setting rows and returns the str_value of the first
 * row whose str_property matches, or the default when no row matches or that value is null.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.EntityFramework.Common
{
    public class MetaSetting
    {
        public static string GetSetting(List<meta_setting> metaSettingList, string setting, string strDefault)
        {
            return metaSettingList.FirstOrDefault(x => x.str_property == setting)?.str_value ?? strDefault;
        }

        public static int GetSetting(List<meta_setting> metaSettingList, string setting, int intDefault)
        {
            // A stored value that is not numeric makes Convert.ToInt32 throw a FormatException.
            // The default is only used when the row or its value is missing.
            return Convert.ToInt32(metaSettingList.FirstOrDefault(x => x.str_property == setting)?.str_value ?? intDefault.ToString());
        }
    }
}
