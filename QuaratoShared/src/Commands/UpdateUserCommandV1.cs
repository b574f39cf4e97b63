/*
 * Has the same user-update fields as UpdateUserCommand, plus the key tags the user may access.
 * Idcab and UserNo are again left out of JSON.
 */
using Quarato.Shared.Enums;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Quarato.Shared.Commands
{
    public class UpdateUserCommandV1
    {
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        [JsonIgnore]
        public virtual int UserNo { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        public UserType UserType { get; set; }

        public double AlcoholLockFrequency { get; set; }

        /// <summary>
        /// Remains null if the JSON omits it; nothing here turns a missing list into an empty one.
        /// </summary>
        public IEnumerable<string> KeyTagAccesses { get; set; }
    }
}
