/*
 * Abstracts the TelvaVio service for three flows: orders, pickup furniture and rearrangement. Each
 * flow has a fetch of imported items, an export of a Melroro id against a reference, and a status
 * update driven by an ITelvaVioWorkOrderDto, and orders alone also fetch their articles by f_id.
 */
using System.Collections.Generic;
using Microsoft.Extensions.Logging;
using Melroro.Tools.RestApi;
using ZalsaLio.ExternalSync.TelvaVio.Exports.Order;
using ZalsaLio.ExternalSync.TelvaVio.Imports;
using ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture;
using ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi
{
    public interface ITelvaVioApi
    {
        IEnumerable<ImportedOrderDto> FetchOrderList();
        IEnumerable<ImportedArticleDto> FetchArticleList(string f_id);
        
        void ExportMelroroId(int id, string refId);
        void ExportPickUpFurnitureMelroroId(int id, string refId);
        void ExportRearrangementMelroroId(int id, string refId);
        void UpdateOrderStatus(ITelvaVioWorkOrderDto order
   );
        void UpdatePickupFurnitureStatus(ITelvaVioWorkOrderDto updatedOrder);
        void UpdateRearrangementStatus(ITelvaVioWorkOrderDto updatedOrder);
        IEnumerable<ImportedPickUpFurnitureDto> FetchPickUpOrderList();
        IEnumerable<ImportedRearrangementDto> FetchRearrangementList();
    }
}
