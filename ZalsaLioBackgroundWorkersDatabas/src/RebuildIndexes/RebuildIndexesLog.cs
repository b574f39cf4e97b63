/*
 * One row of the result set returned by the RebuildIndexes procedure, read by column name. Every
 * column may be NULL, and durationMs becomes a TimeSpan.
 */
using System;
using System.Data.Common;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.RebuildIndexes
{
    public sealed class RebuildIndexesLog
    {
        /// <summary>
        /// Reads only the current row; the caller advances the reader. Example: durationMs 1500
        /// becomes 00:00:01.5000000, and NULL stays null.
        /// </summary>
        public static RebuildIndexesLog From(DbDataReader reader) => new()
        {
            TableName     = reader.GetNullableString("tableName"),
            IndexName     = reader.GetNullableString("indexName"),
            Fragmentation = reader.GetNullableDouble("fragmentation"),
            Command       = reader.GetNullableString("command"),
            Duration      = reader.GetNullableInt32("durationMs") is { } milliseconds
                ? TimeSpan.FromMilliseconds(milliseconds)
                : null,
        };

        public string     TableName     { get; set; }
        public string     IndexName     { get; set; }
        public double?    Fragmentation { get; set; }
        public string     Command       { get; set; }
        public TimeSpan?  Duration      { get; set; }
    }
}
