/*
 * Carries the order payload that BriterixWebApi posts. It is filled by the project service's
 * export, with separate material and quantity fields for the trailer.
 */
using System;
using ZalsaLio.ExternalSync.Briterix.BriterixApi;

namespace ZalsaLio.ExternalSync.Briterix.Exports.Project
{
    public class NewBriterixOrderDto : INewBriterixOrderDto
    {
        public DateTime DateTime { get; set; }
        public string MachineName { get; set; }
        public string CustomerId { get; set; }
        public string Truck { get; set; }
        public string MaterialId { get; set; }
        public string TrailerMaterialId { get; set; }
        /// <summary>
        /// String here, unlike LoadingReceipt's decimal NetQuantity.
        /// </summary>
        public string NetQuantity { get; set; }
        public string TrailerNetQuantity { get; set; }
        public string Adress { get; set; }
        public string Littera { get; set; }
        public string SiteId { get; set; }
        public string Project { get; set; }
        public string MachineID { get; set; }
    }
}
