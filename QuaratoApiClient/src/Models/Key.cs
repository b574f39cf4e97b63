/*
 * Client-side key record with position, name, tag and key number.
 */
namespace Quarato.ApiClient.Models
{
    public class Key
    {
        public int Position { get; set; }
        public string Name { get; set; }
        public string Tag { get; set; }
        public int KeyNumber { get; set; }
    }
}
