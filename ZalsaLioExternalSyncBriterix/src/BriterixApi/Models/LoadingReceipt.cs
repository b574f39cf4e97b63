/*
 * Holds one loading receipt as it is deserialized from a JSON file. The import maps its fields
 * into a workorder and a pre-invoice line.
 */
using System;

namespace ZalsaLio.ExternalSync.Briterix.BriterixApi.Models
{
    public class LoadingReceipt : ILoadingReceipt
    {
        public DateTime DateTime { get; set; }
        public string WeightNumber { get; set; }
        public string MachineName { get; set; }
        public string CustomerId { get; set; }
        public string Truck { get; set; }
        public string MaterialId { get; set; }
        /// <summary>
        /// Decimal here, whereas the outgoing order DTO carries quantities as strings.
        /// </summary>
        public decimal NetQuantity { get; set; }
        public string Adress { get; set; }
        public string Littera { get; set; }
        public string SiteId { get; set; }
        public string MachineId { get; set; }
        public string Project { get; set; }
    }
}
