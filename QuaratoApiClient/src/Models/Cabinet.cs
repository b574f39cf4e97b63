/*
 * Client-side cabinet holding its id, name, alcohol lock frequency and lists of its keys and
 * users.
 */
using System.Collections.Generic;

namespace Quarato.ApiClient.Models
{
    public class Cabinet
    {
        public string Idcab { get; set; }
        public string Name { get; set; }
        public double AlcoholLockFrequency { get; set; }
        public List<Key> Keys { get; set; }
        public List<User> Users { get; set; }
    }
}
