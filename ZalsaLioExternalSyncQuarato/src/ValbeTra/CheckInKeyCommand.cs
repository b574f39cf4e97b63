/*
 * JSON body for the check-in-key post, built from a KeyCheckedIn log.
 */
using System;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class CheckInKeyCommand
    {
        public string KeycardTag { get; set; }

        public DateTime Date { get; set; }
    }
}
