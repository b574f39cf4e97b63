/*
 * Holds the data for adding one key to a cabinet: its name, position, tag and key number.
 */
using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    public class AddKeyCommand
    {
        /// <summary>
        /// [JsonIgnore] stops Newtonsoft.Json from reading or writing Idcab, so a JSON body cannot
        /// set it and code must assign it.
        /// </summary>
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        public string Name { get; set; }

        public int Position { get; set; }

        public string Tag { get; set; }

        public int KeyNumber { get; set; }
    }
}
