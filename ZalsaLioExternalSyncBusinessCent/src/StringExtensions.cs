using System.Globalization;
using System.Linq;
using System.Text;

namespace ZalsaLio.ExternalSync.BusinessCentral
{
    public static class StringExtensions
    {
        /// <summary>
        /// Strips accents (å -> a) and drops what has no ASCII form.
        /// </summary>
        public static string NormalizeToAscii(this string value) =>
            new string(value.Normalize(NormalizationForm.FormD)
                .Where(c => c < 128 && CharUnicodeInfo.GetUnicodeCategory(c) != UnicodeCategory.NonSpacingMark).ToArray());
    }
}
