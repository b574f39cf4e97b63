/*
 * Wraps the Next REST API behind INextApiClient through two separate request paths. Typed calls
 * use a private HttpClient with a Bearer header: GetModel, PostModel and PutModel each make one
 * request, and GetPagedNextModel walks pages of 100 with a JSON filter_str. On failure, each of
 * these adds the URL and raw response body to the exception's Data and rethrows. The import
 * queries instead run synchronously through the inherited GetData with the HeaderAuthorization,
 * build filter_str from key/value tuples, and restart once on a 401. Both pagers read the page
 * count from each response and return one combined list.
 */
using ZalsaLio.ExternalSync.Next.ApiClient.Models;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.Json;
using System.Threading.Tasks;
using ZalsaLio.ExternalSync.Next.Imports.Salesman;
using ZalsaLio.ExternalSync.Next.Imports.Status;
using ZalsaLio.ExternalSync.Next.Imports.Workorder;

namespace ZalsaLio.ExternalSync.Next.ApiClient
{
    public class NextApi : RestApiCaller, INextApiClient
    {
        /// <summary>
        /// Supplies the base address that every HttpClient request prefixes to its relative path.
        /// </summary>
        private readonly NextSyncConfig _config;
        /// <summary>
        /// Used only by the inherited GetData path in GetPaginatedNextDataRetry.
        /// </summary>
        private readonly HeaderAuthorization _authorization;
        /// <summary>
        /// Created once per NextApi and carries the Authorization header on every request it sends.
        /// </summary>
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Sent as size= only by GetPagedNextModel; the GetData-based pager sends no size, so the
        /// server's default applies there.
        /// </summary>
        const int PAGE_SIZE = 100;

        /// <summary>
        /// The token is stored twice: as a HeaderAuthorization for the base class's GetData calls,
        /// and as a default header on _httpClient for the Get/Post/PutModel and GetPagedNextModel
        /// calls. The base gets configuration.Url, while the HttpClient path concatenates
        /// _config.Url with each path itself, so the paths here begin with a slash.
        /// </summary>
        public NextApi(NextSyncConfig configuration, string token) : base(configuration.Url)
        {
            _config = configuration;
            _authorization = new HeaderAuthorization("Bearer", token);
            _httpClient = new HttpClient();
            _httpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}");
        }


        public async Task<NextUser> GetUser(int id)
        {
            return await GetModel<NextUser>($"/user/{id}");
        }
        /// <summary>
        /// Runs two full paged fetches one after the other, active first and then inactive. The
        /// result keeps that order and is not deduplicated.
        /// </summary>
        public async Task<List<NextResource>> GetResources()
        {
            var resourcesActive = await GetResources(true);
            var resourcesNonActive = await GetResources(false);

            return resourcesActive.Concat(resourcesNonActive).ToList();
        }

        /// <summary>
        /// The bool goes into the filter as a JSON literal, for example {"active":true}.
        /// </summary>
        public async Task<List<NextResource>> GetResources(bool active)
        {
            var filter = new Dictionary<string, object>
            {
                {"active", active}
            };

            return await GetPagedNextModel<NextResource>("/resource/", filter);
        }

        /// <summary>
        /// Matches on both project number and work order number across all pages and returns the
        /// first hit, or null when there is none; any other hits are ignored.
        /// </summary>
        public async Task<NextWorkorder> GetWorkorder(string projectNumber, int workorderNumber)
        {
            var filter = new Dictionary<string, object>
            {
                {"projectnumber", projectNumber},
                {"workorderno", workorderNumber}
            };

            var workOrders = await GetPagedNextModel<NextWorkorder>("/workorder/", filter);

            return workOrders.Count > 0 ? workOrders[0] : null;
        }

        /// <summary>
        /// No filter is sent, so the query string carries only page and size.
        /// </summary>
        public async Task<List<NextResourceArticle>> ListResourceArticles(int resourceId)
        {
            return await GetPagedNextModel<NextResourceArticle>($"/resource/article/{resourceId}");
        }

        /// <summary>
        /// Loads every page of articles, then picks the first one with Standard set; returns null
        /// when the list is empty or no article is standard.
        /// </summary>
        public async Task<NextResourceArticle> GetStandardResourceArticle(int resourceId)
        {
            var allResourceArticles = await ListResourceArticles(resourceId);

            return allResourceArticles.FirstOrDefault(a => a.Standard);
        }

        /// <summary>
        /// Returns the first row matching both the work order and the despatch id, or null.
        /// </summary>
        public async Task<NextWorkorderRow> GetWorkorderRowForDespatch(int workorderId, int workorderDespatchId)
        {
            var filter = new Dictionary<string, object>
            {
                {"workorderid", workorderId},
                {"workorderdespatchid", workorderDespatchId}
            };

            var workOrderRows = await GetPagedNextModel<NextWorkorderRow>("/workorderrow/", filter);

            return workOrderRows.Count > 0 ? workOrderRows[0] : null;
        }

        /// <summary>
        /// articleId travels in the query string, not the body; for example, 7 gives
        /// /workorderrow/?articleid=7.
        /// </summary>
        public async Task<NextWorkorderRow> AddWorkorderRow(NextWorkorderRowBase row, int? articleId)
        {
            var postHandle = articleId.HasValue ? $"/workorderrow/?articleid={articleId.Value}" : "/workorderrow/";
            return await PostModel<NextWorkorderRowBase, NextWorkorderRow>(postHandle, row);
        }

        /// <summary>
        /// row is passed as its base type, so the generic serializer writes only
        /// NextWorkorderRowBase properties; row.Id appears only in the path.
        /// </summary>
        public async Task<NextWorkorderRow> UpdateWorkorderRow(NextWorkorderRow row, int? articleId)
        {
            var postHandle = articleId.HasValue
                ? $"/workorderrow/{row.Id}?articleid={articleId.Value}"
                : $"/workorderrow/{row.Id}";
            return await PutModel<NextWorkorderRowBase, NextWorkorderRow>(postHandle, row);
        }

        /// <summary>
        /// Despatches for ordinary work orders: a POST to .../despatch/ creates one, and GET and
        /// PUT address .../despatch/{despatchId}. The three additional-work-order methods below
        /// follow the same scheme under /additionalworkorder/.
        /// </summary>
        public async Task<NextWorkorderDespatch> AddWorkorderDespatch(int workorderId, NextWorkorderDespatchBase despatch)
        {
            return await PostModel<NextWorkorderDespatchBase, NextWorkorderDespatch>($"/workorder/{workorderId}/despatch/", despatch);
        }

        public async Task<NextWorkorderDespatch> GetWorkorderDespatch(int workorderId, int despatchId)
        {
            return await GetModel<NextWorkorderDespatch>($"/workorder/{workorderId}/despatch/{despatchId}");
        }

        public async Task<NextWorkorderDespatch> UpdateWorkorderDespatch(int workorderId, int despatchId, NextWorkorderDespatchBase despatch)
        {
            return await PutModel<NextWorkorderDespatchBase, NextWorkorderDespatch>($"/workorder/{workorderId}/despatch/{despatchId}", despatch);
        }

        public async Task<NextWorkorderDespatch> AddAdditionalWorkorderDespatch(int additionalWorkorderId, NextWorkorderDespatchBase despatch)
        {
            return await PostModel<NextWorkorderDespatchBase, NextWorkorderDespatch>($"/additionalworkorder/{additionalWorkorderId}/despatch/", despatch);
        }

        public async Task<NextWorkorderDespatch> GetAdditionalWorkorderDespatch(int additionalWorkorderId, int despatchId)
        {
            return await GetModel<NextWorkorderDespatch>($"/additionalworkorder/{additionalWorkorderId}/despatch/{despatchId}");
        }

        public async Task<NextWorkorderDespatch> UpdateAdditionalWorkorderDespatch(int additionalWorkorderId, int despatchId, NextWorkorderDespatchBase despatch)
        {
            return await PutModel<NextWorkorderDespatchBase, NextWorkorderDespatch>($"/additionalworkorder/{additionalWorkorderId}/despatch/{despatchId}", despatch);
        }

        /// <summary>
        /// pages starts at 1, so at least one request is always made. After each response, pages is
        /// set from the server's Pages value and the loop runs until currentpage reaches it; for
        /// example, Pages = 3 gives requests for pages 1, 2 and 3, each with size=100. A null
        /// filter adds no filter_str, while an empty dictionary still sends {}.
        /// </summary>
        private async Task<List<T>> GetPagedNextModel<T>(
            string url, Dictionary<string, object> filter = null)
        {
            var currentUrl = "";
            var responseString = "";
            // The dictionary becomes JSON, for example {"projectnumber":"P1","workorderno":5}. It
            // is URI-escaped once and reused unchanged for every page.
            string? filterStr = filter != null ? Uri.EscapeUriString(JsonSerializer.Serialize(filter)) : null;
            try
            {
                var pages = 1;
                var currentpage = 0;

                var result = new List<T>();

                while (currentpage < pages)
                {
                    currentpage++;
                    // The query is rebuilt from the bare url on each page, and ?page= is appended
                    // directly, so url is expected to carry no query string of its own.
                    currentUrl = $"{url}?page={currentpage}&size={PAGE_SIZE}";
                    if (filterStr != null)
                    {
                        currentUrl = currentUrl + $"&filter_str={filterStr}";
                    }
                    
                    using (var response = await _httpClient.GetAsync(_config.Url + currentUrl))
                    {
                        // currentUrl is replaced with the absolute URI actually sent, so the catch
                        // block reports it. The body is read before EnsureSuccessStatusCode so
                        // that an error response's text is also captured.
                        currentUrl = response.RequestMessage.RequestUri.AbsoluteUri;
                        responseString = await response.Content.ReadAsStringAsync();
                        response.EnsureSuccessStatusCode();
                        var paginatedResponse = JsonSerializer.Deserialize<PaginatedResponse<T>>(responseString, new JsonSerializerOptions()
                        {
                            PropertyNameCaseInsensitive = true
                        });

                        // Taken from every page, so the loop follows the latest count the server
                        // reports.
                        pages = paginatedResponse.Pages;
                        result.AddRange(paginatedResponse.Items);
                    }
                }

                return result;
            }
            catch (Exception e)
            {
                // If the request itself fails, URL holds the relative path built for that page,
                // and Response holds the last body read, which is empty on the first page.
                e.Data.Add("URL", currentUrl);
                e.Data.Add("Response", responseString);
                throw;
            }
        }


        public async Task<NextResource> AddResource(NextResource resource)
        {
            var url = "/resource/";
            return await PostModel<NextResource, NextResource>(url, resource);
        }

        public async Task<NextResource> UpdateResource(int id, NextResource resource)
        {
            var url = $"/resource/{id}";
            return await PutModel<NextResource, NextResource>(url, resource);
        }

        /// <summary>
        /// Uses the same PUT path as UpdateResource but sends only NextResourceTypes, whose null
        /// ids are omitted from the JSON.
        /// </summary>
        public async Task<NextResource> UpdateResourceTypes(int id, NextResourceTypes types)
        {
            var url = $"/resource/{id}";
            return await PutModel<NextResourceTypes, NextResource>(url, types);
        }

        /// <summary>
        /// The body is serialized as NextResourceFuelBase, so passing a NextResourceFuel sends only
        /// the base fields; the same holds for UpdateResourceFuel.
        /// </summary>
        public async Task<NextResourceFuel> AddResourceFuel(NextResourceFuelBase resource)
        {
            var url = $"/resource/fuel";
            return await PostModel<NextResourceFuelBase, NextResourceFuel>(url, resource);
        }

        public async Task<List<NextResourceFuel>> ListResourceFuels(int resourceId)
        {
            return await GetPagedNextModel<NextResourceFuel>($"/resource/fuel/{resourceId}");
        }

        public async Task<NextResourceFuel> UpdateResourceFuel(int id, NextResourceFuelBase resourceFuel)
        {
            var url = $"/resource/fuel/{id}";
            return await PutModel<NextResourceFuelBase, NextResourceFuel>(url, resourceFuel);
        }

        public async Task<List<NextItemUnit>> ListItemUnits()
        {
            return await GetPagedNextModel<NextItemUnit>($"/itemunit/");

        }

        /// <summary>
        /// This list and the transportation type list are fetched unfiltered across all pages.
        /// </summary>
        public async Task<List<NextNamedType>> ListMeasuringMethodTypes()
        {
            return await GetPagedNextModel<NextNamedType>($"/type/measuringmethodtype/");
        }

        public async Task<List<NextNamedType>> ListTransportationTypes()
        {
            return await GetPagedNextModel<NextNamedType>($"/type/transportationtype/");
        }

        /// <summary>
        /// Serializes model by its declared type T as UTF-8 JSON, sends a PUT to _config.Url + url,
        /// and deserializes the body as R with case-insensitive names. A non-success status throws
        /// from EnsureSuccessStatusCode only after the body has been read. If the request fails
        /// before any response exists, URL stays empty in Data.
        /// </summary>
        private async Task<R> PutModel<T,R>(string url, T model)
        {
            var absoluteUrl = "";
            var responseString = "";
            try
            {
                var jsonOptions = new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true
                };
                var content = new StringContent(JsonSerializer.Serialize(model, jsonOptions), Encoding.UTF8,
                    "application/json");
                using (var response = await _httpClient.PutAsync(_config.Url + url, content))
                {
                    absoluteUrl = response.RequestMessage.RequestUri.AbsoluteUri;
                    responseString = await response.Content.ReadAsStringAsync();
                    response.EnsureSuccessStatusCode();
                    return JsonSerializer.Deserialize<R>(responseString, jsonOptions);
                }
            }
            catch (Exception e)
            {
                e.Data.Add("URL", absoluteUrl);
                e.Data.Add("Response", responseString);
                throw;
            }
        }

        /// <summary>
        /// Same flow as PutModel for a plain GET; here the id is carried in the path.
        /// </summary>
        private async Task<T> GetModel<T>(string url)
        {
            var absoluteUrl = "";
            var responseString = "";
            try
            {
                var jsonOptions = new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true
                };

                using (var response = await _httpClient.GetAsync(_config.Url + url))
                {
                    absoluteUrl = response.RequestMessage.RequestUri.AbsoluteUri;
                    responseString = await response.Content.ReadAsStringAsync();
                    response.EnsureSuccessStatusCode();
                    return JsonSerializer.Deserialize<T>(responseString, jsonOptions);
                }
            }
            catch (Exception e)
            {
                e.Data.Add("URL", absoluteUrl);
                e.Data.Add("Response", responseString);
                throw;
            }
        }


        /// <summary>
        /// Same as PutModel, but sends a POST.
        /// </summary>
        private async Task<R> PostModel<T, R>(string url, T model)
        {
            var absoluteUrl = "";
            var responseString = "";
            try
            {
                var jsonOptions = new JsonSerializerOptions
                {
                    PropertyNameCaseInsensitive = true
                };
                var content = new StringContent(JsonSerializer.Serialize(model, jsonOptions), Encoding.UTF8, "application/json");

                using (var response = await _httpClient.PostAsync(_config.Url + url, content))
                {
                    absoluteUrl = response.RequestMessage.RequestUri.AbsoluteUri;
                    responseString = await response.Content.ReadAsStringAsync();
                    response.EnsureSuccessStatusCode();
                    return JsonSerializer.Deserialize<R>(responseString, jsonOptions);
                }
            }
            catch (Exception e)
            {
                e.Data.Add("URL", absoluteUrl);
                e.Data.Add("Response", responseString);
                throw;
            }
        }

        /// <summary>
        /// Filters with changed__ge set to fetchFrom formatted to whole seconds and wrapped in JSON
        /// quotes, with no time zone conversion. Reads through the synchronous pager that retries
        /// once on a 401.
        /// </summary>
        public IEnumerable<ImportedNextWorkorder> GetWorkOrders(DateTime fetchFrom)
        {
            var filters = new List<(string key, string value)>()
            {
                FetchFromFilter(fetchFrom)
            };

            return GetPaginatedNextData<ImportedNextWorkorder>("/workorder/", filters);
        }

        public IEnumerable<ImportedNextExtraWorkorder> GetAdditionalWorkOrders(DateTime fetchFrom)
        {
            var filters = new List<(string key, string value)>()
            {
                FetchFromFilter(fetchFrom)
            };

            return GetPaginatedNextData<ImportedNextExtraWorkorder>("/additionalworkorder/", filters);
        }

        /// <summary>
        /// The additional work order number is sent as a JSON string. Returns the first match or
        /// null.
        /// </summary>
        public async Task<NextAdditionalWorkorder?> GetAdditionalWorkorder(string projectNumber, string additionalWorkorderNumber)
        {
            var filter = new Dictionary<string, object>
            {
                {"projectnumber", projectNumber},
                {"additionalworkorderno", additionalWorkorderNumber}
            };

            var workOrders = await GetPagedNextModel<NextAdditionalWorkorder>("/additionalworkorder/", filter);

            return workOrders.Count > 0 ? workOrders[0] : null;
        }

        /// <summary>
        /// The three tuples become one filter object, for example
        /// {"changed__ge":"…","active__le":false,"nextvehicleactive__ge":true}. The booleans stay
        /// unquoted because tuple values are inserted as raw JSON.
        /// </summary>
        public IEnumerable<NextSalesman> GetSalesmen(DateTime fetchFrom)
        {

            var filters = new List<(string key, string value)>()
            {
                FetchFromFilter(fetchFrom),
                ("active__le", "false"),
                ("nextvehicleactive__ge", "true")
            };

            return GetPaginatedNextData<NextSalesman>("/user/", filters);
        }

        /// <summary>
        /// All ids go into a single id__in array; for example, ids 1, 2 and 3 give [1,2,3], and an
        /// empty sequence sends []. The two status queries below follow the same pattern.
        /// </summary>
        public IEnumerable<NextProject> GetProjectsById(IEnumerable<int> ids)
        {
            var filters = new List<(string key, string value)>()
            {
                IdInFilter(ids)
            };

            return GetPaginatedNextData<NextProject>("/project/", filters);
        }

        public IEnumerable<NextWorkorderStatus> GetWorkorderStatuses(
            IEnumerable<int> ids)
        {
            var filters = new List<(string key, string value)>()
            {
                IdInFilter(ids)
            };

            return GetPaginatedNextData<NextWorkorderStatus>("/status/workorder/", filters);
        }

        public IEnumerable<NextProjectStatus> GetProjectStatusesById(
            IEnumerable<int> ids)
        {
            var filters = new List<(string key, string value)>()
            {
                IdInFilter(ids)
            };

            return GetPaginatedNextData<NextProjectStatus>("/status/project/", filters);
        }

        #region helper methods
        (string key, string value) FetchFromFilter(DateTime fetchFrom)
            => ("changed__ge", $"\"{fetchFrom:yyyy-MM-dd HH:mm:ss}\"");
        (string key, string value) IdInFilter(IEnumerable<int> ids)
            => ("id__in", $"[{string.Join(",", ids.ToArray())}]");

        #endregion

        /// <summary>
        /// Callers enter here, so every query starts with isRetry false and gets at most one retry.
        /// </summary>
        private IEnumerable<T> GetPaginatedNextData<T>(string url, List<(string key, string value)> filters)
        {
            return GetPaginatedNextDataRetry<T>(url, filters, false);
        }
        /// <summary>
        /// Requests pages from 1 until the server's Pages count is reached, passing filter_str and
        /// page as query values to the inherited GetData with _authorization. filter_str is rebuilt
        /// on every page.
        /// </summary>
        private IEnumerable<T> GetPaginatedNextDataRetry<T>(string url, List<(string key, string value)> filters, bool isRetry)
        {
            try
            {
                var pages = 1;
                var currentpage = 0;

                var result = new List<T>();

                while (currentpage < pages)
                {
                    currentpage++;
                    var response = GetData<string>(
                        new GetRequestByNameValueCollection(url, _authorization,
                            new()
                            {
                                {
                                    "filter_str", ToFilterStr(filters)
                                },
                                { "page", currentpage.ToString() }
                            }
                        ));

                    // Uses default options, so property name matching here is case-sensitive,
                    // unlike in GetPagedNextModel.
                    var next = JsonSerializer.Deserialize<PaginatedResponse<T>>(response);
                    pages = next.Pages;
                    result.AddRange(next.Items);
                }


                return result;
            }
            catch (Melroro.Tools.RestApi.Exceptions.RequestException requestEx) when (((requestEx.InnerException as WebException)?.Response as HttpWebResponse)?.StatusCode == HttpStatusCode.Unauthorized && !isRetry)
            {
                // Reached only for a RequestException wrapping a WebException with HTTP 401 on the
                // first attempt. Paging restarts from page 1 and the items gathered so far are
                // discarded; a second 401 or any other error propagates.
                return GetPaginatedNextDataRetry<T>(url, filters, true);
            }
        }


        /// <summary>
        /// Joins the tuples into a JSON object, inserting each value verbatim, so values must
        /// already be JSON literals. For example, ("id__in","[1,2]") and ("active__le","false")
        /// give {"id__in":[1,2],"active__le":false}. Keys are not escaped, and an empty list gives
        /// an empty string rather than {}.
        /// </summary>
        private string ToFilterStr(IEnumerable<(string key, string value)> filters)
        {
            if (!filters.Any())
            {
                return String.Empty;
            }

            var sb = new StringBuilder();
            sb.Append("{");
            sb.Append(string.Join(",", filters.Select(filter => "\"" + filter.key + "\":"+ filter.value)));
            sb.Append("}");

            return sb.ToString();
        }
    }
}
