/*
 * Updates a user. Idcab and UserNo carry [JsonIgnore] and must be set in code, while name, tag,
 * role and alcohol-lock frequency are read from JSON.
 */
using Quarato.Shared.Enums;
using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    public class UpdateUserCommand
    {
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        [JsonIgnore]
        public virtual int UserNo { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }

        /// <summary>
        /// If the JSON body has no UserType, this stays 0, which is UserType.User.
        /// </summary>
        public UserType UserType { get; set; }

        public double AlcoholLockFrequency { get; set; }
    }
}
