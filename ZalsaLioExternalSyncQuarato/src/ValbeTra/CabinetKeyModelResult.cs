/*
 * One key as ValbeTraClient.Keys deserializes it; ConfigurationExport copies all four fields into
 * Quarato's Key.
 */
namespace ZalsaLio.ExternalSync.Quarato.ValbeTra
{
    public class CabinetKeyModelResult
    {
        public int Position { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        public int KeyNumber { get; set; }
    }
}
