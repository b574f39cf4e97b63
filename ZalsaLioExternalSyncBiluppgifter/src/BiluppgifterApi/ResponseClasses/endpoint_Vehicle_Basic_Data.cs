/*
 * Root object for the basic-data response; its Basic property holds BasicData.
 */
namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Vehicle_Basic_Data
    {
        public Basic Basic { get; set; }
    }

}
