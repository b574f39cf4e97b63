/*
 * Holds the same user-creation fields as AddUserCommand, plus KeyTagAccesses, a list of key tags
 * for the user.
 */
using Quarato.Shared.Enums;
using Newtonsoft.Json;
using System.Collections.Generic;

namespace Quarato.Shared.Commands
{
    public class AddUserCommandV1
    {
        /// <summary>
        /// [JsonIgnore] keeps Idcab out of both serialization and deserialization, so code must
        /// fill it in.
        /// </summary>
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        public int UserNo { get; set; }

        public UserType UserType { get; set; }

        public double AlcoholLockFrequency { get; set; }

        /// <summary>
        /// Stays null when the JSON omits it, because nothing here defaults it to an empty list.
        /// </summary>
        public IEnumerable<string> KeyTagAccesses { get; set; }
    }
}
