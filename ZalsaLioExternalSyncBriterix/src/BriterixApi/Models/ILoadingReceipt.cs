/*
 * Describes a loading receipt read from Briterix: its time, weight number, truck, customer,
 * material and site, with the net quantity as a decimal.
 */
using System;

namespace ZalsaLio.ExternalSync.Briterix.BriterixApi.Models {
    public interface ILoadingReceipt {
        DateTime DateTime { get; }
        string WeightNumber { get; }
        string MachineName { get; }
        string CustomerId { get; }
        string Truck { get; }
        string MaterialId { get; }
        decimal NetQuantity { get; }
        string Adress { get; }
        string Littera { get; }
        string SiteId { get; }
        string MachineId { get; }
        string Project { get; }
    }
}
