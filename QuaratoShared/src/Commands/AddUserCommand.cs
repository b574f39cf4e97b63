/*
 * Holds the data for creating a cabinet user: number, name, tag, role and alcohol-lock frequency.
 */
using Quarato.Shared.Enums;
using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    public class AddUserCommand
    {
        /// <summary>
        /// Excluded from JSON by [JsonIgnore], so the cabinet id is never taken from the request
        /// body.
        /// </summary>
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        public int UserNo { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        /// <summary>
        /// If the JSON omits this, it keeps the enum default 0, which is UserType.User.
        /// </summary>
        public UserType UserType { get; set; }

        public double AlcoholLockFrequency { get; set; }
    }
}
