/*
 * A cabinet as listed by CabinetsAsync; Idcab selects every later per-cabinet request and sync-key
 * entry.
 */
namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class CabinetModelResult
    {
        public string Idcab { get; set; }

        public double AlcoholLockFrequency { get; set; }

        public string Name { get; set; }
    }
}
