/*
 * Updates a key. Idcab and Position are ignored by Newtonsoft.Json and must be set in code, so
 * only KeyNumber, Name and Tag are read from the JSON body.
 */
using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    public class UpdateKeyCommand
    {
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        [JsonIgnore]
        public virtual int Position { get; set; }

        public int KeyNumber { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }
    }
}
