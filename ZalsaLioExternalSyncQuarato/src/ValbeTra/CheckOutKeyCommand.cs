/*
 * JSON body for the check-out-key post; LogImport sends it only when the log has a key tag.
 */
using System;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class CheckOutKeyCommand
    {
        public string KeycardTag { get; set; }

        public string SalesmanBadge { get; set; }

        public DateTime Date { get; set; }
    }
}
