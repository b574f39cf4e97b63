/*
 * Holds one log row's object item id with its interval date and due date.
 */
using System;

namespace ZalsaLio.ExternalSync.RegenerateAllObjectItemLogs
{
    public class ObjectItemLogModel
    {
        public int ObjectItemId { get; set; }
        public DateTime IntervalDate { get; set; }
        public DateTime DueDate { get; set; }
    }
}
