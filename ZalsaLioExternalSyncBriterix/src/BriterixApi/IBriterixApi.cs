/*
 * Defines the contract for exchanging data with Briterix. One call reads loading receipts back,
 * and the other sends a new order described by INewBriterixOrderDto.
 */
using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Briterix.BriterixApi {
    public interface IBriterixApi {
        IEnumerable<Models.LoadingReceipt> GetLoadingReceipts();
        void NewOrder(INewBriterixOrderDto orderDto);
    }

    public interface INewBriterixOrderDto {
        DateTime DateTime { get; }
        string MachineName { get; }
        string CustomerId { get; }
        string Truck { get; }
        string MaterialId { get; }
        string TrailerMaterialId { get; }
        /// <summary>
        /// Quantities are strings here, unlike the decimal NetQuantity on ILoadingReceipt.
        /// </summary>
        string NetQuantity { get; }
        string TrailerNetQuantity { get; }
        string Adress { get; }
        string Littera { get; }
        string SiteId { get; }
        string Project { get; }
        string MachineID { get; }
    }
}
