/*
 * Describes a stored log entry; it has the fields of AddLogCommand minus Idcab, plus an integer
 * Id.
 */
using Quarato.Shared.Enums;
using System;

namespace Quarato.Shared.Models
{
    public class LogModel
    {
        public DateTime Time { get; set; }

        public string KeyTag { get; set; }

        public LogType LogType { get; set; }

        public string UserTag { get; set; }

        public int Id { get; set; }
    }
}
