/*
 * Adds to UserModel the integer positions of the keys listed for the user.
 */
using System.Collections.Generic;

namespace Quarato.Shared.Models
{
    public class UserFullModel : UserModel
    {
        public IEnumerable<int> AccessibleKeysPositions { get; set; }
    }
}
