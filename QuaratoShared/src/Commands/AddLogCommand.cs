/*
 * Describes one log event to record for a cabinet: when it happened, which key and user tags took
 * part, and what kind of event it was.
 */
using Quarato.Shared.Enums;
using Newtonsoft.Json;
using System;

namespace Quarato.Shared.Commands
{
    public class AddLogCommand
    {
        /// <summary>
        /// Newtonsoft.Json skips this property because of [JsonIgnore], so it stays null after
        /// deserialization until code sets it.
        /// </summary>
        [JsonIgnore]
        public virtual string Idcab { get; set; }

        public DateTime Time { get; set; }

        public string KeyTag { get; set; }

        public LogType LogType { get; set; }

        public string UserTag { get; set; }
    }
}
