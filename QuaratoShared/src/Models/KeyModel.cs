/*
 * Describes a cabinet key with the same four fields that AddKeyCommand sends: position, name, tag
 * and key number.
 */
namespace Quarato.Shared.Models
{
    public class KeyModel
    {
        public int Position { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        public int KeyNumber { get; set; }
    }
}
