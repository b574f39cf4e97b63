/*
 * Builds the System.Text.Json body that sets an action's status from a workorder, exposing only
 * the computed status_id.
 */
using JsonProperty = System.Text.Json.Serialization.JsonPropertyNameAttribute;
using ZalsaLio.Core.Types.Enums;
using ZalsaLio.ExternalSync.IAuditor.Exports;

namespace ZalsaLio.ExternalSync.IAuditor.IAuditorWebApi
{
    public class UpdateActionStatusModel
    {
        private readonly MelroroWorkOrderDto _workorder;

        public UpdateActionStatusModel(MelroroWorkOrderDto workorder)
        {
            _workorder = workorder;
        }

        [JsonProperty("status_id")]
        public string Status => GetStatusCode(_workorder.Status);

        private string GetStatusCode(int? exportResultStatus)
        {
            if (!exportResultStatus.HasValue) return null;
            
            // The nullable int is cast to WorkorderStatus. Created and Started share one status
            // id, and any other value yields null, just as a missing status does.
            return (Core.Types.Enums.WorkorderStatus) exportResultStatus switch
            {
                WorkorderStatus.Completed => "7223d809-553e-4714-a038-62dc98f3fbf3",
                WorkorderStatus.Cancelled => "06308884-41c2-4ee0-9da7-5676647d3d75",
                WorkorderStatus.Created => "20ce0cb1-387a-47d4-8c34-bc6fd3be0e27",
                WorkorderStatus.Started => "20ce0cb1-387a-47d4-8c34-bc6fd3be0e27",
                _=> null
            };
        }
    }
}
