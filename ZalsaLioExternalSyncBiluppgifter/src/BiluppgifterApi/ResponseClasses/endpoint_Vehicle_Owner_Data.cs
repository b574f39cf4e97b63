/*
 * Root object for a vehicle-owner response: a type string, plate and VIN attributes, and the
 * Owner.
 */
using System;

namespace ZalsaLio.ExternalSync.Biluppgifter.BiluppgifterApi.ResponseClasses
{
    public class endpoint_Vehicle_Owner_Data
    {
        public string Type { get; set; }

        public Attributes Attributes { get; set; }

        public Owner Owner { get; set; }
    }
}
