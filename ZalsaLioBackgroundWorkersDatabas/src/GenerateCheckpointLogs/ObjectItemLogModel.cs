/*
 * Holds one log row to insert: the object item id, its interval date and its due date.
 */
using System;

namespace ZalsaLio.BackgroundWorkers.DatabaseMaintenance.GenerateCheckpointLogs
{
    public class ObjectItemLogModel
    {
        public int ObjectItemId { get; set; }
        public DateTime IntervalDate { get; set; }
        public DateTime DueDate { get; set; }
    }
}
