/*
 * Same as CabinetFullModel, except that users embed whole KeyModel objects instead of key
 * positions.
 */
using System.Collections.Generic;

namespace Quarato.Shared.Models
{
    public class CabinetModelFullV1 : CabinetModel
    {
        public IEnumerable<KeyModel> Keys { get; set; }

        /// <summary>
        /// The property name is singular (User), and Newtonsoft.Json uses it as the JSON name by
        /// default.
        /// </summary>
        public IEnumerable<UserModelFullV1> User { get; set; }
    }
}
