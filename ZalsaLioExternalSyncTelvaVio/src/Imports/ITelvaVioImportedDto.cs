/*
 * Describes the read-only shapes of data imported from TelvaVio. Result envelopes pair an
 * ErrorMessage and a search-parameter object with a Message sequence of order or article items,
 * and each item exposes its fields through the order or article property interfaces.
 * IImportOrdersConfig carries the URL, token, default project and company that an order import
 * uses.
 */
using System;
using System.Collections.Generic;
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public interface ITelvaVioImportedDto
        {
            TelvaVioProperties Item { get; }
        }

    public interface IImportedTelvavioResult
    {
        ErrorMessage Error { get; }
        object SearchParam { get; }
        /// <summary>
        /// Each element wraps one order, and TelvaVioWebApiMock fills this from the message array
        /// of its JSON.
        /// </summary>
        IEnumerable<ImportedOrderDto> Message { get; }
    }
    public interface IImportedTelvavioArticleResult
    {
        ErrorMessage Error { get; }
        object SearchParam { get; }
        IEnumerable<ImportedArticleDto> Message { get; }
    }
    public interface IImportedArticleDto  
    {
        TelvaVioArticleProperties Article { get; }
    }
    public interface IImportedOrderProperties
    {
        string DeliveryObject { get; }

        /// <summary>
        /// Read through TelvaVioDateConverter instead of default date parsing; nullable so an order
        /// can lack a pickup slot date.
        /// </summary>
        [JsonConverter(typeof(TelvaVioDateConverter))]
        DateTime? PickupSlotDate { get; }

        string OrderResponsibleCellphone { get; }

        string OrderResponsibleTelephone { get;  }

        string InvoiceReferenceId { get; }

        string InvoiceName { get; }

        string InvoiceEmailName { get; }

        string ExternalBusinessId { get; }

        string DeliveryOrganisationNumber { get; }

        string DeliveryContactName { get; }
        string DeliveryContactPhone { get; }
        string DeliveryContactEmail { get; }
        string DeliveryAddress { get; }
        string F_id { get; }

        string PrintOrderUrl { get; }

    }
    public interface IImportedArticleProperties
    {
        /// <summary>
        /// Quantity and both prices are nullable, so a missing value reads as null rather than
        /// zero.
        /// </summary>
        decimal? Quantity { get; }
        string Category { get; }

        string Product { get; }

        string Type { get; }

        decimal? Price { get; }

        decimal? TotalPrice { get; }

    }
    
    public interface IImportOrdersConfig
    {
        string Url { get; }

        string Token { get; }

        string DefaultProject { get; }
        int Company { get; }
    }
}
