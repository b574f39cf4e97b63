/*
 * Client-side cabinet user with number, name, tag, type, alcohol lock frequency and a list of
 * accessible key positions.
 */
using System.Collections.Generic;
using Quarato.Shared.Models;

namespace Quarato.ApiClient.Models
{
    public class User
    {
        public int UserNo { get; set; }
        public string Name { get; set; }
        public string Tag { get; set; }
        public UserType UserType { get; set; }
        public double AlcoholLockFrequency { get; set; }
        public List<int> AccessibleKeysPositions { get; set; }
    }
}
