using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    /// <summary>
    /// Body of the action description PUT.
    /// </summary>
    public class UpdateDescriptionModel<T>
    {
        public UpdateDescriptionModel(T description)
        {
            Description = description;
        }

        [JsonPropertyName("description")]
        public T Description { get; }
    }
}
