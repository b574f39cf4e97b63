/*
 * Holds the new name and alcohol-lock frequency for an existing cabinet.
 */
using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    public class UpdateCabinetCommand
    {
        /// <summary>
        /// Because of [JsonIgnore], Idcab never comes from the JSON body and must be set in code.
        /// </summary>
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        public string Name { get; set; }

        public double AlcoholLockFrequency { get; set; }
    }
}
