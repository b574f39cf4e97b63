/*
 * Request body naming a workorder, serialised under the workorderId field.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ChangeStatus
    {
        [JsonPropertyName("workorderId")]
        public int WorkorderId { get; set; }
    }
}
