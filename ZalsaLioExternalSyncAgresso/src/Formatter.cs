/*
 * Builds names from a date format in which '#' marks a sequence number. The number is either
 * given, counted from matching files, or taken from the saved FileSequenser counter.
 */
using System;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace ZalsaLio.ExternalSync.Agresso
{
    public static class Formatter
    {
        public static string DateAndSequenceFormat(string format, int seq, DateTime? date = null)
        {
            if (date == null)
            {
                date = DateTime.Now;
            }
            string dateStr = date.Value.ToString(format);
            // Each run of '#' becomes seq padded to the total '#' count, so "yyyyMMdd-###" with 7
            // ends in "-007" and "##-##" with 5 gives "0005-0005".
            return Regex.Replace(dateStr, "[#]{1,}", seq.ToString("D" + format.Count(c => c == '#').ToString()));
        }

        public static string DateAndSequenceFormat(string format, DirectoryInfo directoryInfo, DateTime? date = null)
        {
            if (date == null)
            {
                date = DateTime.Now;
            }
            string dateStr = date.Value.ToString(format);
            // Each '#' becomes "?*", which matches one or more characters, so seq is one more than
            // the number of files that match the formatted name.
            string replaced = Regex.Replace(dateStr, "[#]", "?*");

            int seq = directoryInfo.GetFiles(replaced).Length + 1;
            return DateAndSequenceFormat(format, seq, date);
        }

        public static string DateAndSequenceFormat(this string format, DateTime? date = null)
        {
            if (date == null)
            {
                date = DateTime.Now;
            }
            FileSequenser sequenser = new FileSequenser();
            int seq = sequenser.NextSequenceNumber(format, date.Value);
            sequenser.SaveState();
            return DateAndSequenceFormat(format, seq, date);
        }
    }
}
