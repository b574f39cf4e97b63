using Newtonsoft.Json;
using ZalsaLio.Core.SharedKernel.ExternalSync;
using ZalsaLio.Core.Types.__ExternalSync;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.TelvaVio.Imports
{
    public static class TelvaVioParser
    {
       /// <summary>
       /// Returns the text inside the first parentheses, e.g. "Storage hall (4711)" gives "4711".
       /// Without ')' it returns everything after '(': "Hall (4711" gives "4711". Without '(' the
       /// start index is 0, so "4711)" gives "4711" and a string with no brackets comes back whole.
       /// A null input throws, and so does a ')' that comes before the first '(' because the length
       /// goes negative.
       /// </summary>
       public static string GetDeliveryObjectNumber(string deliveryobject)
        {
            string returnValue = "";
            if (deliveryobject.Contains(')'))
            {
                returnValue = deliveryobject.Substring((deliveryobject.IndexOf('(')) + 1, deliveryobject.IndexOf(')') - deliveryobject.IndexOf('(') - 1);
            }
            else
            {
                returnValue = deliveryobject.Substring((deliveryobject.IndexOf('(')) + 1);
            }

            return returnValue;
        }
    }

    public class ErrorMessage
    {
        [JsonProperty("errorcode")]
        public string ErrorCode { get; set; }
        [JsonProperty("message")]
        public string Message { get; set; }
        /// <summary>
        /// No JsonProperty here; Newtonsoft matches "inputerrors" by case-insensitive name.
        /// </summary>
        public List<InputErrors> InputErrors { get; set; }
    }
    public class InputErrors
    {
        public string Parameter { get; set; }
        public string Message { get; set; }
    }

    public class ImportOrdersConfig : BaseExternalSyncConfig, IImportOrdersConfig
    {
        private readonly ExternalSyncConfig _syncConfig;

        public ImportOrdersConfig(ExternalSyncConfig syncConfig) : base(syncConfig)
        {
            _syncConfig = syncConfig;
        }

        public string Url { get { return _syncConfig.Parameter1; } }
        public string Token { get { return _syncConfig.Parameter2; } }
        public string DefaultProject { get { return _syncConfig.Parameter3; } }
        /// <summary>
        /// An unset company becomes 0.
        /// </summary>
        public int Company { get { return _syncConfig.Company ?? 0; } }
    }
    public class ImportedArticleDto: IImportedArticleDto
    {
        [JsonProperty("item")]
        public TelvaVioArticleProperties Article { get; set; }
    }

    public class TelvaVioArticleProperties: IImportedArticleProperties
    {
        /// <summary>
        /// Holds the coerced price, so a pieceprice sent as null reads back as 0.
        /// </summary>
        private decimal? _pieceprice; 
        [JsonProperty("articlecount")]
        public decimal? Quantity { get; set; }
        [JsonProperty("articlelcategory")]
        public string Category { get; set; }
        [JsonProperty("articleproduct")]
        public string Product { get; set; }
        [JsonProperty("articletype")]
        public string Type { get; set; }
        [JsonProperty("pieceprice")]
        public decimal? Price
        {
            get
            {
                return _pieceprice;
            }
            set
            {
                // Only runs when the JSON contains pieceprice; if the member is absent the setter
                // is skipped and Price stays null. Quantity and TotalPrice are not coerced and can
                // be null.
                _pieceprice=CheckIsDecimal(value);
            }
        }
        [JsonProperty("totalprice")]
        public decimal? TotalPrice { get; set; }

        /// <summary>
        /// Maps null to 0 and passes any other value through unchanged.
        /// </summary>
        private decimal? CheckIsDecimal(decimal? value)
        {
            if (!value.HasValue)
            {
                return 0;
            }
            return value;
        }
    }

    public class ImportedTelvaVioArticleResult : IImportedTelvavioArticleResult
    {
        public ErrorMessage Error { get; set; }
        [JsonProperty("search_parameter")]
        public object SearchParam { get; set; }
        public IEnumerable<ImportedArticleDto> Message { get; set; }
        /// <summary>
        /// Error starts as an empty object so callers can read its fields when the response has no
        /// error member; an explicit JSON null still overwrites it.
        /// </summary>
        public ImportedTelvaVioArticleResult()
        {
            Error = new ErrorMessage();
        }
    }

    public class ImportedOrderDto: ITelvaVioImportedDto
    {
        [JsonProperty("item")]
        public TelvaVioProperties Item { get; set; }
    }

#if OLD_TELVAVIO_PROPERTIES // an older copy of TelvaVioProperties.cs, left out of the build
    public class TelvaVioProperties
    {
        [JsonProperty("f_id")]
        public string F_id { get; set; }
        [JsonProperty("deliveryorganisationnumber")]
        public string DeliveryOrganisationNumber { get; set; }
        [JsonProperty("addras")]
        public string DeliveryAddress { get; set; }
        [JsonProperty("delivery_object")]
        public string DeliveryObject { get; set; }
        [JsonProperty("delivery_contact_name")]
        public string DeliveryContactName { get; set; }
        [JsonProperty("delivery_contact_phone")]
        public string DeliveryContactPhone { get; set; }
        [JsonProperty("delivery_contact_email")]
        public string DeliveryContactEmail { get; set; }
        [JsonProperty("invoicereferenceid")]
        public string InvoiceReferenceId { get; set; }
        [JsonProperty("invice_email_name")]
        public string InvoiceEmailName { get; set; }
        [JsonProperty("ordering_responsible_cellphone")]
        public string OrderResponsibleCellphone { get; set; }
        [JsonProperty("invoicename")]
        public string InvoiceName { get; set; }
        [JsonProperty("pickupslotdate")]
        public string PickupSlotDate { get; set; }
    }
#endif
    public class ImportedTelvaVioResult : IImportedTelvavioResult
    {
        public ErrorMessage Error { get; set; }
        [JsonProperty("search_parameter")]
        public object SearchParam { get; set; }
        public IEnumerable<ImportedOrderDto> Message { get; set; }
        /// <summary>
        /// Same default as the article result: Error is non-null unless the response sets it to
        /// null.
        /// </summary>
        public ImportedTelvaVioResult()
        {
            Error = new ErrorMessage();
        }
    }
}
