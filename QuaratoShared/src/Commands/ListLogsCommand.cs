/*
 * Queries a cabinet's logs; both filters are nullable, so either one or both can be left unset.
 */
using System;

namespace Quarato.Shared.Commands
{
    public class ListLogsCommand
    {
        public string Idcab { get; set; }

        public DateTime? DateFrom { get; set; }

        public int? IdFrom { get; set; }
    }
}
