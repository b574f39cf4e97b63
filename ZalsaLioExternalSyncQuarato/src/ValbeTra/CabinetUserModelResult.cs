/*
 * A user or admin from a cabinet's user lists; KeyTagAccesses holds key tags that
 * MelroroUserToModel turns into key positions.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class CabinetUserModelResult
    {
        public int UserNo { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        public double AlcoholLockFrequency { get; set; }

        public IEnumerable<string> KeyTagAccesses { get; set; }
    }
}
