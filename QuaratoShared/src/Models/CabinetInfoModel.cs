/*
 * Extends CabinetModel with three counts, for keys, users and accesses, in place of the full
 * lists.
 */
namespace Quarato.Shared.Models
{
    public class CabinetInfoModel : CabinetModel
    {
        public int KeyCount { get; set; }

        public int UserCount { get; set; }

        public int AccessCount { get; set; }
    }
}
