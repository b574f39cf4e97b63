/*
 * Root object for the technical response, exposing it through one Technical property.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Vehicle_Technical_Data
    {
        public Technical Technical { get; set; }
    }

}
