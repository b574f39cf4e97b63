using System;
using System.Data.SqlTypes;
using System.Globalization;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance
{
    /// <summary>
    /// Meta setting 'chatbot_retention_days'.
    ///
    /// The maximum lives here and nowhere else, so every step that deletes by this
    /// retention applies the same limit.
    /// </summary>
    public static class ChatbotRetention
    {
        /// <summary>
        /// Used when the value is absent or invalid.
        /// </summary>
        public const int DefaultDays = 90;

        /// <summary>
        /// The longest retention the steps apply.
        /// </summary>
        public const int MaxDays = 365;

        /// <summary>
        /// The value column may be null or empty.
        /// </summary>
        public const string ValueSql = "select top 1 str_value from meta_setting where str_property = 'chatbot_retention_days' order by id";

        /// <summary>
        /// Reads 'chatbot_retention_days'. A missing or invalid setting keeps the default.
        /// A setting outside 1..<see cref="MaxDays"/> is used as <see cref="MaxDays"/>.
        /// </summary>
        public static int Days(string value, MaintenanceLog log)
        {
            // Null, empty and whitespace-only values are not parsed. They fall back to DefaultDays
            // with a warning.
            if (string.IsNullOrWhiteSpace(value))
            {
                log.Warning(string.Format(
                    "meta_setting '{0}' has no value. The step uses {1} days.",
                    "chatbot_retention_days",
                    DefaultDays)
                );

                return DefaultDays;
            }

            // Leading and trailing spaces are trimmed and the invariant culture is used, so " 120
            // " reads as 120 whatever the server's regional settings are.
            if (!int.TryParse(value.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, out var days))
            {
                log.Warning(string.Format(
                    "meta_setting '{0}' is not a whole number: '{1}'. The step uses {2} days.",
                    "chatbot_retention_days",
                    value,
                    DefaultDays)
                );

                return DefaultDays;
            }

            // Effective returns its input unchanged only for 1..365. So 0, -5 and 400 all take
            // this branch and come back as 365.
            if (Effective(days) != days)
            {
                log.Warning(string.Format(
                    "meta_setting '{0}' is {1}, but the maximum is {2} days. The step uses {3} days.",
                    "chatbot_retention_days",
                    days,
                    MaxDays,
                    MaxDays)
                );

                return MaxDays;
            }

            return days;
        }

        /// <summary>
        /// The days actually applied: the setting when it lies in 1..<see cref="MaxDays"/>,
        /// otherwise <see cref="MaxDays"/>.
        /// </summary>
        public static int Effective(int days)
        {
            if (days > 0 && days <= MaxDays) return days;

            return MaxDays;
        }

        /// <summary>
        /// The oldest date that is still kept, or null when the cutoff would fall
        /// before the earliest date SQL Server's datetime can hold.
        /// </summary>
        public static DateTime? CutOff(DateTime now, int days)
        {
            // The subtraction is the number of days back to the earliest SQL Server datetime. A
            // retention reaching that far would produce an unstorable cutoff. Example: 90 days
            // gives now minus 90 days.
            if (days >= (now - SqlDateTime.MinValue.Value).TotalDays) return null;

            return now.AddDays(-days);
        }
    }
}
