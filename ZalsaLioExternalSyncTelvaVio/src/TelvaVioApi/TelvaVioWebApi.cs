/*
 * Client for the TelvaVio REST API. Every call is a form-encoded POST through RestApiCaller with
 * empty HTTP authorization, and the token travels as the "key" form field. Fetch methods return
 * web shop orders, their articles, and pickup-furniture and rearrangement records. The
 * Export…MelroroId methods write an internal id into a record's externalbusinessid, and the
 * Update…Status methods map the internal work order status to a TelvaVio code and post it. A
 * reported error becomes a TelvaVioApiException.
 */
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZalsaLio.ExternalSync.TelvaVio.Exports.Order;
using ZalsaLio.ExternalSync.TelvaVio.Imports;
using ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture;
using ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi
{
    public class TelvaVioWebApi : RestApiCaller, ITelvaVioApi
    {
        private readonly string _token;
        /// <summary>
        /// Built anew on every read; requests carry no HTTP credentials, only the key field.
        /// </summary>
        private static EmptyAuthorization EmptyAuth => new EmptyAuthorization();

        public TelvaVioWebApi(string baseUrl, string token) : base(baseUrl)
        {
            // The token is added as the "key" form field to each request below.
            _token = token;
        }
        
        /// <summary>
        /// Fetches web shop orders flagged for an external invoice; fetchvalue names the columns
        /// the reply should carry.
        /// </summary>
        public IEnumerable<ImportedOrderDto> FetchOrderList()
        {
            // Only orders whose externalbusinessid is still empty are fetched. Once
            // ExportMelroroId has written the internal id, an order no longer matches.
            var postData = new NameValueCollection
            {
                {"restapi_names", "true"},
                {"search_datafield_externalbusinessid", "IS_NULL"},
                {"search_datafield_createexternalinvoice", "1"},
                {"fetchvalue", "f_id,externalbusinessid,deliverytypeid,orderstatusid,orderresponsiblecellphone,orderresponsibletelephone,deliveryorganisationnr,deliverycontactname,deliverycontactphone,deliverycontactemail,invoicereferenceid,invoicename,invoiceemailname,pickupslotdate,deliveryaddress,deliveryobject,printorderurl,totalprice,createexternalinvoice,"},
                { "key", _token}
            };

            // The reply is taken as raw JSON text so the error code can be read before a result
            // type is chosen.
            var response = PostData<string>(new PostRequestByNameValueCollection("webshoporder/fetchlist", EmptyAuth, postData));
            // A missing errorcode field passes null to int.Parse, which throws
            // ArgumentNullException instead of TelvaVioApiException; a non-numeric value throws
            // FormatException.
            if (int.Parse(JObject.Parse(response)["errorcode"]?.ToString()) != 0)
            {   
                var error = JsonConvert.DeserializeObject<ErrorMessage>(response);
                // The error body must include InputErrors, or the Select throws instead of the
                // TelvaVioApiException.
                var errors = string.Join(",", error.InputErrors.Select(x => x.Message));
                throw new TelvaVioApiException($"Error on import TelvaVio workorder {error.Message}, {errors}");
            }

            // On success the order records are read from the result's Message property.
            var orders = JsonConvert.DeserializeObject<ImportedTelvaVioResult>(response);
            return orders.Message;
        }
        
        /// <summary>
        /// Lists the items of one order, matched by orderid; a null f_id is sent as an empty
        /// string.
        /// </summary>
        public IEnumerable<ImportedArticleDto> FetchArticleList(string f_id)
        {
            var postData = new NameValueCollection
            {
                { "restapi_names", "true" },
                {"search_datafield_orderid", f_id ?? ""},
                {"fetchvalue", "pieceprice,totalprice,orderid,articlelcategory,articleproduct,articletype,articlecount,"},
                { "key", _token}
            };
            
            var response = PostData<string>(new PostRequestByNameValueCollection("webshoporderitems/fetchlist", EmptyAuth, postData));
            // Unlike the other fetches, this error path reads only Message, not InputErrors.
            if (int.Parse(JObject.Parse(response)["errorcode"]?.ToString()) != 0)
            {   
                var error = JsonConvert.DeserializeObject<ErrorMessage>(response);
                throw new TelvaVioApiException($"Error on import TelvaVio articles {error.Message}");
            }
            
            var orders = JsonConvert.DeserializeObject<ImportedTelvaVioArticleResult>(response);
            return orders.Message;
        }
        
        public void ExportMelroroId(int id, string refId)
        {
            const string path = "webshoporder/edit/";
            var postData = new NameValueCollection
            {
                { "externalbusinessid", $"{id}" },
                { "key", _token}
            };

            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{refId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            // The edit calls compare ErrorCode as a string, so only the exact text "0" counts as
            // success; a reply without errorcode leaves it null and throws.
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"Could not send Id {id} to telvaVio APi {deserializeEx.Message}");
            }   
        }
        
        public void UpdateOrderStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            // new int() is 0, the value that later means "send nothing".
            var status = new int();
            // With UEStatus set, statuses outside 2–5 become 6; statuses 2–5 get 0 here, but the
            // next switch always replaces that value.
            if (updatedOrder.UEStatus)
                switch (updatedOrder.Status)
                {
                    case 2:
                    case 5:
                    case 3:
                    case 4:
                        status = 0;
                        break;
                    default:
                        status = 6;
                        break;
                }

            // This switch runs whatever UEStatus is. Traces: Status 3 gives 9 and Status 5 gives 7
            // in either case; Status 1 with UEStatus gives 6, and Status 1 without it stays 0.
            switch (updatedOrder.Status)
            {
                case 2:
                case 3:
                case 4:
                    status = 9;
                    break;
                case 5:
                    status = 7;
                    break;
            }

            // No TelvaVio code applies, so the method returns without a request and without
            // signalling the caller.
            if (status == 0)
            {
                return;
            }

            const string path = "webshoporder/edit/";
            var postData = new NameValueCollection
            {
                {"orderstatusid", $"{status}"},
                { "key", _token}
            };

            // WorkorderId names the TelvaVio record in the path, while the error text reports
            // ExternalReference.
            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{updatedOrder.WorkorderId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"TelvaVio ExportWorkorder melroroId:{updatedOrder.ExternalReference} RequestErrorMessage:{deserializeEx.Message}");
            }
        }
        
        public void UpdatePickupFurnitureStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            // Unlike UpdateOrderStatus, this mapping ignores UEStatus.
            var status = new int();
            // Statuses 2 to 5 all become pickup status 5; any other, such as 1, stays 0 and sends
            // nothing.
            switch (updatedOrder.Status)
            {
                case 2:
                case 3:
                case 4:
                case 5:
                    status = 5;
                    break;
                default:
                    status = 0;
                    break;
            }

            if (status == 0)
            {
                return;
            }

            // Example: Status 4 with WorkorderId 123 posts status=5 and the key to
            // pickupfurniture/edit/123.
            const string path = "pickupfurniture/edit/";
            var postData = new NameValueCollection
            {
                { "status", $"{status}" },
                { "key", _token}
            };
            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{updatedOrder.WorkorderId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"Could not send Id {updatedOrder.ExternalReference} to telvaVio APi {deserializeEx.Message}");
            }
        }
        
        public void UpdateRearrangementStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            var status = new int();
            // Same shape as the pickup mapping, but statuses 2 to 5 become rearrangement status 2.
            switch (updatedOrder.Status)
            {
                case 2:
                case 3:
                case 4:
                case 5:
                    status = 2;
                    break;
                default:
                    status = 0;
                    break;
            }

            if (status == 0)
            {
                return;
            }

            const string path = "rearrangements/edit/";
            var postData = new NameValueCollection
            {
                { "status", $"{status}" },
                { "key", _token}
            };
            // Posts to rearrangements/edit/{WorkorderId}; a nonzero ErrorCode throws with
            // ExternalReference in the message.
            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{updatedOrder.WorkorderId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"Could not send Id {updatedOrder.ExternalReference} to telvaVio APi {deserializeEx.Message}");
            }
        }
        
        /// <summary>
        /// Asks for pickup records flagged externalerrand=1 whose externalbusinessid is still null;
        /// ExportPickUpFurnitureMelroroId fills that field, so claimed records stop matching.
        /// </summary>
        public IEnumerable<ImportedPickUpFurnitureDto> FetchPickUpOrderList()
        {
            var postData = new NameValueCollection
            {
                {"search_datafield_externalerrand", "1"},
                {"search_datafield_externalbusinessid", "IS_NULL"},
                { "key", _token}
            };

            var response = PostData<string>(new PostRequestByNameValueCollection("pickupfurniture/fetchlist", EmptyAuth, postData));
            // The error text joins Message with each InputErrors message, separated by commas.
            if (int.Parse(JObject.Parse(response)["errorcode"]?.ToString()) != 0)
            {   
                var error = JsonConvert.DeserializeObject<ErrorMessage>(response);
                var errors = string.Join(",", error.InputErrors.Select(x => x.Message));
                throw new TelvaVioApiException($"Error on import TelvaVio pickup Furniture order {error.Message}, {errors}");
            }

            var orders = JsonConvert.DeserializeObject<ImportedPickUpFurnitureResult>(response);
            return orders.Message;
        }
        
        /// <summary>
        /// Same filter as FetchPickUpOrderList, applied to rearrangement records; a record leaves
        /// the list once ExportRearrangementMelroroId has set its externalbusinessid.
        /// </summary>
        public IEnumerable<ImportedRearrangementDto> FetchRearrangementList()
        {
            var postData = new NameValueCollection
            {
                {"search_datafield_externalerrand", "1"},
                {"search_datafield_externalbusinessid", "IS_NULL"},
                { "key", _token}
            };

            var response = PostData<string>(new PostRequestByNameValueCollection("rearrangements/fetchlist", EmptyAuth, postData));
            if (int.Parse(JObject.Parse(response)["errorcode"]?.ToString()) != 0)
            {   
                var error = JsonConvert.DeserializeObject<ErrorMessage>(response);
                var errors = string.Join(",", error.InputErrors.Select(x => x.Message));
                throw new TelvaVioApiException($"Error on import TelvaVio rearrangement order {error.Message}, {errors}");
            }

            var orders = JsonConvert.DeserializeObject<ImportedRearrangementResult>(response);
            return orders.Message;
        }
        
        /// <summary>
        /// Sets externalbusinessid and moves the pickup record to status 3 in one request.
        /// </summary>
        public void ExportPickUpFurnitureMelroroId(int id, string refId)
        {
            const string path = "pickupfurniture/edit/";
            const int status = 3;
            var postData = new NameValueCollection
            {
                { "key", _token },
                { "externalbusinessid", $"{id}" },
                { "status", $"{status}" }
            };

            // The reply is checked like the other edits: any ErrorCode text other than "0" throws.
            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{refId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"Could not send Id {id} to telvaVio APi {deserializeEx.Message}");
            }   
        }
        
        /// <summary>
        /// Unlike the pickup version, this sends only externalbusinessid and no status.
        /// </summary>
        public void ExportRearrangementMelroroId(int id, string refId)
        {
            const string path = "rearrangements/edit/";
            var postData = new NameValueCollection
            {
                { "externalbusinessid", $"{id}" },
                { "key", _token}
            };

            var response = PostData<string>(new PostRequestByNameValueCollection($"{path}{refId}", EmptyAuth, postData));
            var deserializeEx = JsonConvert.DeserializeObject<TelvaVioExportResponse>(response);
            if (deserializeEx.ErrorCode != "0")
            {
                throw new TelvaVioApiException($"Could not send Id {id} to telvaVio APi {deserializeEx.Message}");
            }   
        }
        
    }
}
