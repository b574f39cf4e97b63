/*
 * JSON body for the illegal-opening post, naming the cabinet and local time.
 */
using System;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class ReportIllegalOpeningCommand
    {
        public string Idcab { get; set; }

        public DateTime Date { get; set; }
    }
}
