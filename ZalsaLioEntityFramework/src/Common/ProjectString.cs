/*
 * Builds a project code string from three numbers. The part lengths and the dash choice are read
 * from the meta_setting list through MetaSetting.GetSetting, and a zero first number gives an
 * empty string.
 */
using ZalsaLio.Core.Types.Extensions.String.ToBoolean;
using ZalsaLio.Core.Types.Extensions.String.ToInt;
using System.Collections.Generic;

namespace ZalsaLio.EntityFramework.Common
{
    public class ProjectString
    {
        public static string Generate(int project0, int project1, int project2, List<meta_setting> settings)
        {
            if (project0 == 0)
            {
                return string.Empty;
            }

            // A missing setting falls back to "0". With a length of 0, that part comes out empty
            // in the no-dash format, because PadLeft(0) leaves the string unchanged and
            // Substring(Length - 0) keeps nothing.
            int project0Length = MetaSetting.GetSetting(settings, Constants.MetaSettingProperty.PROJECT_FORMAT_0_LENGTH, "0").ToInt(0);
            int project1Length = MetaSetting.GetSetting(settings, Constants.MetaSettingProperty.PROJECT_FORMAT_1_LENGTH, "0").ToInt(0);

            bool projectWithoutDash = MetaSetting.GetSetting(settings, Constants.MetaSettingProperty.PROJECT_FORMAT_WITHOUT_DASH, "0").ToBoolean();

            string projectFormat = string.Empty;
            string project0String = project0.ToString();
            string project1String = project1.ToString();
            string project2String = project2.ToString();


            // Without dash
            if (projectWithoutDash)
            {
                projectFormat = "{0}{1}{2}";
                project0String = project0String.PadLeft(project0Length, '0');
                // Pads with zeros and then keeps only the last project0Length characters. For
                // example, 5 with length 3 gives "005", and 12345 with length 3 gives "345".
                project0String = project0String.Substring(project0String.Length - project0Length);
                project1String = project1String.PadLeft(project1Length, '0');
                project1String = project1String.Substring(project1String.Length - project1Length);
                
            }
            else
            {
                // With dashes the numbers are used unpadded, so 12, 3, 7 gives "12-3-7". The third
                // number is padded in neither format.
                projectFormat = "{0}-{1}-{2}";
            }

            return string.Format(projectFormat, project0String, project1String, project2String);
        }
    }
}
