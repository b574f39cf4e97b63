/*
 * Body that AlcotestFail posts as JSON; LogImport fills it from an alcohol-test log with cabinet,
 * user tag and local time.
 */
using System;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class AlcotestFailCommand
    {
        public string Idcab { get; set; }

        public string SalesmanBadge { get; set; }

        public DateTime Date { get; set; }
    }
}
