/*
 * Adds to UserModel the user's accessible keys as full KeyModel objects instead of positions.
 */
using System.Collections.Generic;

namespace Quarato.Shared.Models
{
    public class UserModelFullV1 : UserModel
    {
        public IEnumerable<KeyModel> AccessibleKeys { get; set; }
    }
}
