using Newtonsoft.Json;

namespace Quarato.Shared.Commands
{
    /// <summary>
    /// Works the other way round from UpdateKeyCommand. Here KeyNumber is excluded from JSON and
    /// must be set in code, while Position, Name and Tag come from the body.
    /// </summary>
    public class UpdateKeyCommandV1
    {
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        [JsonIgnore]
        public virtual int KeyNumber { get; set; }

        public int Position { get; set; }

        public string Name { get; set; }

        public string Tag { get; set; }
    }
}
