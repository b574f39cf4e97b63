/*
 * Root object for the inspection response, holding Inspection and its InspectionData.
 */
using System.Text.Json.Serialization;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Vehicle_Inspection_Data
    {
        public Inspection Inspection { get; set; }
    }

}
