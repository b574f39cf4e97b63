/*
 * Extends CabinetModel with the cabinet's keys and users, where each user lists the key positions
 * tied to it.
 */
using System.Collections.Generic;

namespace Quarato.Shared.Models
{
    public class CabinetFullModel : CabinetModel
    {
        public IEnumerable<KeyModel> Keys { get; set; }

        public IEnumerable<UserFullModel> Users { get; set; }
    }
}
