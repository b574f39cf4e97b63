/*
 * Implements ITelvaVioApi from embedded data, with no network calls. Each fetch method parses a
 * fixed JSON response with Newtonsoft.Json into the matching result type and returns its message
 * items. The export and status methods assemble NameValueCollection form fields from their
 * arguments. The three status methods share one pattern: they map the work order's TelvaVio
 * Status, plus UEStatus for orders, to an outgoing code, use 0 to mean no mapping, and return
 * early on it. Only FetchOrderList alters the parsed data, giving each order a fresh GUID f_id.
 */
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using Melroro.Tools.RestApi;
using ZalsaLio.Core.Types;
using ZalsaLio.ExternalSync.TelvaVio.Exports.Order;
using ZalsaLio.ExternalSync.TelvaVio.Imports;
using ZalsaLio.ExternalSync.TelvaVio.Imports.PickupFurniture;
using ZalsaLio.ExternalSync.TelvaVio.Imports.Rearrangement;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi
{
    /// <summary>
    /// Keeps no fields, so each call parses its own embedded JSON and calls do not affect one
    /// another.
    /// </summary>
    public class TelvaVioWebApiMock: ITelvaVioApi
    {
        /// <summary>
        /// Parses the embedded response into ImportedTelvaVioResult and returns its single order
        /// item.
        /// </summary>
        public IEnumerable<ImportedOrderDto> FetchOrderList()
        {
            // There is exactly one element in message, so the returned list always holds one
            // order.
            var json = "{\"errorcode\":\"0\",\"search_parameters\": {\"search_datafield_fid\": \" \",\"search_datafield_deliveryactivity\": \" \",\"search_datafield_deliveryobject\": \" \",\"search_datafield_pickupslotdate_start\": \"\",\"search_datafield_pickupslotdate_start_hours\": \"\",\"search_datafield_externalbusinessid\":\"IS_NULL\"},\"message\": [{\"item\": {\"deliveryobject\": \"Vita skolan (123133)\",\"deliveryaddress\":\"kallegaten\",\"pickupslotdate\": \"2021-05-26\",\"orderresponsiblecellphone\": \"070-0000001\",\"orderresponsibletelephone\": \"026000001\",\"invoicereferenceid\": \"2020VV50505\",\"invoicename\": \"Eva Provsson\",\"invoiceemailname\": \"eva.provsson@municipality.example\",\"externalbusinessid\": \"\",\"deliverycontactname\": \"\",\"deliverycontactphone\": \"\",\"deliverycontactemail\": \"\",\"f_id\": \"83\", \"orderstatusid\" : \"3\",\"deliveryorganisationnr\" : \"8898-1221\",\"printorderurl\" :\"https//:www.testtest.test\",\"deliverytypeid\": \"Beställ levtjänst\",\"totalprice\" : \"899\",\"createexternalinvoice\" : \"Ja\"}}]}";
            var resultObject = JObject.Parse(json);
            var errorcode = resultObject["errorcode"]?.ToString();
            // The message array binds to result.Message, which the loop below walks.
            var result = JsonConvert.DeserializeObject<ImportedTelvaVioResult>(json);
            foreach (var dto in result.Message)
            {
                // Replaces the f_id read from the JSON with a fresh GUID string, so repeated calls
                // return different f_id values instead of the same fixed one.
                dto.Item.F_id = Guid.NewGuid().ToString();
            }

            // Copies the items into a new List, so the caller gets a list instance of its own,
            // separate from the deserialized result.
            var imporedDtos = new List<ImportedOrderDto>();
            imporedDtos.AddRange(result.Message);
            return imporedDtos;
        }

        public IEnumerable<ImportedArticleDto> FetchArticleList(string f_id)
        {
            // There are two articles in message, and the second has empty pieceprice and
            // totalprice strings, unlike the first.
            var json = "{\"errorcode\":\"0\",\"search_parameters\": {\"search_datafield_orderid\": \" 54645 \"},\"message\": [{\"item\": {\"articlecount\": \"5\",\"articlelcategory\":\"Möbler\",\"articleproduct\": \"Förvaring\",\"articletype\": \"Förvaringsskåp\",\"pieceprice\": \"500.00\",\"totalprice\": \"2500.00\"}}, {\"item\":{\"articlecount\": \"1\",\"articlelcategory\":\"Möbler\",\"articleproduct\": \"Sittmöbler\",\"articletype\": \"Konferensstol\",\"pieceprice\": \"\",\"totalprice\": \"\"}}]}";
            var resultObject = JObject.Parse(json);
            var errorcode = resultObject["errorcode"]?.ToString();
            // Deserialized into ImportedTelvaVioArticleResult and, as with orders, copied into a
            // new list in JSON order.
            var result = JsonConvert.DeserializeObject<ImportedTelvaVioArticleResult>(json);
            var imporedDtos = new List<ImportedArticleDto>();
            imporedDtos.AddRange(result.Message);
            return imporedDtos;
        }

        /// <summary>
        /// Maps any Status from 2 to 5 to outgoing status 2 and ignores every other value. For
        /// example, Status 5 gives 2, while Status 1 or null leaves status at 0 and the method
        /// returns.
        /// </summary>
        public void UpdateRearrangementStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            // 0 is the no-mapping marker, and each branch below overwrites it with a real code.
            int status = 0;

            // Comparing the nullable Status with a number is false when Status is null, so a null
            // status matches no branch.
            if (updatedOrder.Status == 4)
            {
                //telvavio 4 = Avslutad MelroroExternalSyncStatus.Cancelled
                status = 2;
                         
            }
            else if (updatedOrder.Status == 3)
            {
                //telvavio 3 = redo OrderStatus.WorkCompleted
                status = 2;
            }
            else if (updatedOrder.Status == 2)
            {
                //telvavio 2 = påbörjad OrderStatus.InProgress
                status = 2;
            }
            else if (updatedOrder.Status == 5)
            {
                //telvavio 5 avvisad status OrderStatus.CancelledByCoordinator
                status = 2;
            }
            
            //Skip status that is none of the statuses above.
            if (status == 0)
            {
                // Leaving here means no request fields are assembled for an unmapped status.
                return;
            }

            var request = new NameValueCollection();
            // A null WorkorderId becomes an empty string, so the f_id entry is always present.
            request.Add("f_id", updatedOrder.WorkorderId ?? "");
            // Interpolation turns the chosen code into text, so 2 becomes "2".
            request.Add("status", $"{status}");
            request.Add("key", "_token");
        }
        /// <summary>
        /// Returns the two pickup items of the embedded JSON.
        /// </summary>
        public IEnumerable<ImportedPickUpFurnitureDto> FetchPickUpOrderList()
        {
            // In this verbatim string, each doubled quote stands for one quote character in the
            // JSON text.
            var json =  @"{
    ""errorcode"": ""0"",
    ""search_parameters"": {
        ""search_datafield_fid"": "" "",
        ""search_datafield_customerid"": "" "",
    },
    ""message"": [
        {
            ""item"": {
                ""customerid"": ""1"",
                ""createuser_name"": ""demo restapi"",
                ""createuser_email"": ""demo@test.example"",
                ""createuser_id"": ""111"",
                ""createdate"": ""2021-10-25 14:29:16"",
                ""edituser_name"": """",
                ""edituser_email"": """",
                ""edituser_id"": """",
                ""editdate"": """",
                ""erranddate"": ""2021-10-25 14:29:16"",
                ""deliverytype"": ""2"",
                ""companyname"": ""Ströms skola"",
                ""address"": ""Hälleg.11"",
                ""city"": ""Örebro"",
                ""articledescription"": ""Skolbänk bok"",
                ""articlecount"": ""12"",
                ""otherinformation"": ""Hus 2 vinden"",
                ""attachedfiles"": """",
                ""status"": ""1"",
                ""comment"": """",
                ""externalerrand"": ""1"",
                ""externalreferenceid"": """",
                ""externalbusinessid"": """",
                ""contactname"": ""Alex Exempel"",
                ""contactphonenumber"": ""0700000002"",
                ""contactemail"": ""Alex.Exempel@test.example"",
                ""f_id"": ""21test"",
                ""createdateuser"": ""111"",
                ""workgroup_id"": ""111""
            }
        },
        {
            ""item"": {
                ""customerid"": ""1"",
                ""createuser_name"": ""test testapi"",
                ""createuser_email"": ""testapi@test.example"",
                ""createuser_id"": ""111"",
                ""createdate"": ""2021-10-25 14:25:44"",
                ""edituser_name"": """",
                ""edituser_email"": """",
                ""edituser_id"": """",
                ""editdate"": """",
                ""erranddate"": ""2021-10-25 14:25:44"",
                ""deliverytype"": ""2"",
                ""companyname"": ""Ströms skola"",
                ""address"": ""Hiälleg.11"",
                ""city"": ""Örebro"",
                ""articledescription"": ""Skolbänk björk"",
                ""articlecount"": ""10"",
                ""otherinformation"": ""Hus 2 vinden"",
                ""attachedfiles"": """",
                ""status"": ""1"",
                ""comment"": """",
                ""externalerrand"": ""1"",
                ""externalreferenceid"": """",
                ""externalbusinessid"": """",
                ""contactname"": ""Alex Exempel"",
                ""contactphonenumber"": ""0701111111"",
                ""contactemail"": ""Alex.Exempel@test.example"",
                ""f_id"": ""15test"",
                ""createdateuser"": ""111"",
                ""workgroup_id"": ""111""
            }
        }
    ]
}";
            var resultObject = JObject.Parse(json);
            var errorcode = resultObject["errorcode"].ToString();
            // Binds the JSON to ImportedPickUpFurnitureResult, so its message array becomes
            // result.Message.
            var result = JsonConvert.DeserializeObject<ImportedPickUpFurnitureResult>(json);
            // Returned as deserialized, with no copy into a new list and no f_id rewrite, so the
            // f_id values are the ones written in the JSON.
            return result.Message;
        }
        /// <summary>
        /// Returns the two rearrangement items of the embedded JSON.
        /// </summary>
        public IEnumerable<ImportedRearrangementDto> FetchRearrangementList()
        {
            // Like the pickup data, this is a verbatim string, and both items have status "1" and
            // an empty externalbusinessid.
            var json = @"{
    ""errorcode"": ""0"",
    ""search_parameters"": {
        ""search_datafield_fid"": "" "",
        ""search_datafield_companyname"": """",
    },
    ""message"": [
        {
            ""item"": {
                ""companyname"": ""Näringslivsenheten"",
                ""createuser_name"": ""test testapi"",
                ""createuser_email"": ""testapi@test.example"",
                ""createuser_id"": ""111"",
                ""createdate"": ""2021-10-22 14:55:17"",
                ""edituser_name"": """",
                ""edituser_email"": """",
                ""edituser_id"": """",
                ""editdate"": """",
                ""datafield_8067"": """",
                ""totalsaveco"": """",
                ""totalsavecost"": """",
                ""totalarticles"": """",
                ""totalpiecepurchaseprice"": """",
                ""totalprice"": """",
                ""address"": ""Testninggatan 22"",
                ""city"": ""Gävle"",
                ""productdescription"": ""Vi är i behov av 2 stycken ståbord.\r\n"",
                ""otherinformation"": ""Gärna på plats innan 25/11 "",
                ""files"": """",
                ""contactperson"": ""Test Testlund"",
                ""contactphonenumber"": ""0701111111"",
                ""contactemail"": ""test.testlund@test.example"",
                ""customerid"": ""1"",
                ""erranddate"": ""2021-10-22 14:55:17"",
                ""status"": ""1"",
                ""comment"": """",
                ""deliveryactivity"": """",
                ""deliveryobject"": """",
                ""externalerrand"": ""1"",
                ""externalbusinessid"": """",
                ""f_id"": ""22test"",
                ""createdateuser"": ""111"",
                ""workgroup_id"": ""111""
            }
        },
        {
            ""item"": {
                ""companyname"": ""Styrning och stöd"",
                ""createuser_name"": ""test testapi"",
                ""createuser_email"": ""testapi@test.example"",
                ""createuser_id"": ""111"",
                ""createdate"": ""2021-10-11 12:50:23"",
                ""edituser_name"": """",
                ""edituser_email"": """",
                ""edituser_id"": """",
                ""editdate"": """",
                ""datafield_8067"": """",
                ""totalsaveco"": """",
                ""totalsavecost"": """",
                ""totalarticles"": """",
                ""totalpiecepurchaseprice"": """",
                ""totalprice"": """",
                ""address"": ""Testinggatan 30 D, plan 4"",
                ""city"": ""Gävle"",
                ""productdescription"": ""Tre kontorsstolar"",
                ""otherinformation"": ""Så snart som möjligt"",
                ""files"": """",
                ""contactperson"": ""Test Testström"",
                ""contactphonenumber"": ""070-111111"",
                ""contactemail"": ""test.testtrom@test.example"",
                ""customerid"": ""1"",
                ""erranddate"": ""2021-10-11 12:50:23"",
                ""status"": ""1"",
                ""comment"": """",
                ""deliveryactivity"": """",
                ""deliveryobject"": """",
                ""externalerrand"": ""1"",
                ""externalbusinessid"": """",
                ""f_id"": ""14test"",
                ""createdateuser"": ""111"",
                ""workgroup_id"": ""111""
            }
   	}
    ]
}";
            var resultObject = JObject.Parse(json);
            var errorcode = resultObject["errorcode"].ToString();
            var result = JsonConvert.DeserializeObject<ImportedRearrangementResult>(json);
            // As with pickup orders, the deserialized Message is returned directly and keeps its
            // JSON f_id values.
            return result.Message;
        }
        /// <summary>
        /// Assembles only the externalbusinessid and key fields for an order, while the pickup and
        /// rearrangement exports add f_id as well.
        /// </summary>
        public void ExportMelroroId(int id, string refId)
        {
            var request = new NameValueCollection();
            
            // The Melroro id is written as text, so 42 becomes "42".
            request.Add("externalbusinessid", $"{id}");
            request.Add("key", "_token");

        }
        /// <summary>
        /// Builds the pickup export fields: externalbusinessid from the collection initializer,
        /// then f_id and a fixed status.
        /// </summary>
        public void ExportPickUpFurnitureMelroroId(int id, string refId)
        {
            var request = new NameValueCollection
            {
                { "externalbusinessid", $"{id}" },
            };
            // A null refId becomes an empty f_id, so the entry is still added.
            request.Add("f_id", refId ?? "");
            // Status 3 is always set with the pickup export, whatever the order's state.
            request.Add("status", $"{3}");
            request.Add("key", "_token");
        }
        /// <summary>
        /// Uses the same externalbusinessid, f_id and key fields as the pickup export, but adds no
        /// status entry.
        /// </summary>
        public void ExportRearrangementMelroroId(int id, string refId)
        {
            var request = new NameValueCollection
            {
                { "externalbusinessid", $"{id}" },
            };
            request.Add("f_id", refId ?? "");
            request.Add("key", "_token");
        }
        /// <summary>
        /// Chooses the outgoing order status from UEStatus and the TelvaVio Status, checking the
        /// UEStatus case first.
        /// </summary>
        public void UpdateOrderStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            // Stays 0 when no branch matches, which makes the method return early.
            int status = 0;

            // Fires only when Status is outside 2 to 5. A lifted comparison with null is true for
            // each !=, so UEStatus true with a null Status also gives 6. For example, UEStatus
            // true with Status 1 gives 6, UEStatus true with Status 3 skips this branch and gives
            // 9, and UEStatus false with Status 1 gives 0.
            if (updatedOrder.UEStatus && updatedOrder.Status != 2 && updatedOrder.Status != 5 && updatedOrder.Status != 3 && updatedOrder.Status != 4)
            {
                // 6 = "Avslutad" melroroStatus.Closed
                status = 6;
            }
            else if (updatedOrder.Status == 4)
            {
                //telvavio 4 = Avslutad MelroroExternalSyncStatus.Cancelled
                status = 9;
                         
            }
            else if (updatedOrder.Status == 3)
            {
                //telvavio 3 = Klar OrderStatus.WorkCompleted
                status = 9;
            }
            else if (updatedOrder.Status == 2)
            {
                //telvavio 2 = påbörjad OrderStatus.InProgress
                status = 9;
            }
            else if (updatedOrder.Status == 5)
            {
                //telvavio 5 avvisad status OrderStatus.CancelledByCoordinator
                status = 7;
            }
            
            //Skip status that is none of the statuses above.
            if (status == 0)
            {
                // Reached, for example, with UEStatus false and Status 1 or null.
                return;
            }

            var request = new NameValueCollection();
            // The order update carries only orderstatusid and key, with no f_id field, unlike the
            // other two status updates.
            request.Add("orderstatusid", $"{status}");
            request.Add("key", "_token");
        }

        /// <summary>
        /// Maps any Status from 2 to 5 to outgoing status 5 and ignores other values, so Status 3
        /// gives 5 while Status 6 gives 0 and an early return. UEStatus is not consulted here.
        /// </summary>
        public void UpdatePickupFurnitureStatus(ITelvaVioWorkOrderDto updatedOrder)
        {
            int status = 0;

            // A null Status fails every equality test below, so it ends at the early return.
            if (updatedOrder.Status == 4)
            {
                //telvavio 4 = Avslutad MelroroExternalSyncStatus.Cancelled
                status = 5;
                         
            }
            else if (updatedOrder.Status == 3)
            {
                //telvavio 3 = redo OrderStatus.WorkCompleted
                status = 5;
            }
            else if (updatedOrder.Status == 2)
            {
                //telvavio 2 = påbörjad OrderStatus.InProgress
                status = 5;
            }
            else if (updatedOrder.Status == 5)
            {
                //telvavio 5 avvisad status OrderStatus.CancelledByCoordinator
                status = 5;
            }
            
            //Skip status that is none of the statuses above.
            if (status == 0)
            {
                return;
            }

            var request = new NameValueCollection();
            // f_id comes from WorkorderId, with null turned into an empty string.
            request.Add("f_id", updatedOrder.WorkorderId ?? "");
            request.Add("status", $"{status}");
            request.Add("key", "_token");
        }
    }
}
