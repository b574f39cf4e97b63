/*
 * Root object for the status response, exposing it through one Status property.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Vehicle_Status_Data
    {
        public Status Status { get; set; }
    }

}
