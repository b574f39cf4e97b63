/*
 * Holds one vehicle row. Name, license plate, brand, model and model year are strings, and status
 * and fuel type are nullable ints. A Deleted flag and created and modified timestamps complete it.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.Vehicle
{
    public class VehicleModel
    {
        public int id { get; set; }
        public string str_name { get; set; }
        public string str_licenseplate { get; set; }
        public string str_brand { get; set; }
        public string str_model { get; set; }
        public string str_modelyear { get; set; }
        public int? int_status { get; set; }
        public int? int_fueltype { get; set; }
        public bool Deleted { get; set; }
        public DateTime? time_created { get; set; }
        public DateTime? time_modified { get; set; }
    }
}
