/*
 * Reads and writes workorders, comments, time reports and files through a REST service that needs
 * a token. Almost every call goes through Send. Send gets a token from MelroroTokenStore under
 * this instance's key, wraps it as a header authorization and passes it to a delegate that builds
 * and sends one request through the RestApiCaller helpers. On a 401, Send invalidates that token,
 * gets a new one and runs the same delegate once more. UploadFile sends a multipart request on its
 * own HttpClient and applies the same renew-and-retry step to the response status code.
 */
using Microsoft.Extensions.Logging;
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.Interfaces;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;
using ZalsaLio.Core.Types.Enums;
using TimeReportStatus = ZalsaLio.Core.Types.Enums.TimereportStatus;
using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text;
using System.Text.Json;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class ValbeTraRepository : RestApiCaller, IValbeTraRepository
    {
        private readonly string _api;
        private readonly string _username;
        private readonly string _password;
        /// <summary>
        /// Built once in the constructor from the address, username and password. Every token
        /// lookup, invalidation and renewal in this instance uses this one key.
        /// </summary>
        private readonly string _tokenKey;
        /// <summary>
        /// May be null. RenewToken is the only place that logs, and it uses a null-conditional
        /// call.
        /// </summary>
        private readonly ILogger _logger;

        public ValbeTraRepository(string api, string username, string password, ILogger logger = null) : base(api)
        {
            _api = api;
            _username = username;
            _password = password;
            _tokenKey = MelroroTokenStore.CreateKey(api, username, password);
            _logger = logger;
        }

        /// <summary>
        /// This is an iterator method, so no request is sent until the result is first enumerated.
        /// A failure or a 401 therefore surfaces at the first MoveNext, not at this call, and each
        /// new enumeration sends the request again.
        /// </summary>
        public IEnumerable<WorkorderDtoResult> GetNewWorkorders(INewWorkordersDto dto)
        {
            // Both date conditions are always present. Each value is inserted with its default
            // string conversion, and the extra query conditions below are appended with "and".
            StringBuilder filter = new StringBuilder($"modified ge {dto.FetchFrom} and created ge {dto.SyncCreated}");
            if (dto.Queries != null && dto.Queries.Any())
            {
                foreach (DynamicQuery dtoQuery in dto.Queries)
                {
                    // Operator.Equals maps to "eq". Every other operator value maps to "ne".
                    string relationalOperator = dtoQuery.Operator == Operator.Equals ? "eq" : "ne";
                    filter.Append(dtoQuery.Values.Length > 1 ? " and (" : " and ");
                    // Example: Property "status", EqualTo, Values [1, 2] appends " and (status eq 1
                    // or status eq 2)". Several or-terms are wrapped in parentheses; a single term is not.
                    filter.Append(string.Join(" or ", dtoQuery.Values.Select(x => $"{dtoQuery.Property} {relationalOperator} {x}")));
                    if (dtoQuery.Values.Length > 1) filter.Append(")");
                }
            }

            NameValueCollection query = new NameValueCollection();
            query.Add("$select",
                        "workorder_external_system," +
                        "id," +
                        "start," +
                        "time," +
                        "ordermarking," +
                        "contactphone," +
                        "contactperson," +
                        "contactemail," +
                        "workingsite," +
                        "description," +
                        "projectNumber," +
                        "status," +
                        "project_customtext1," +
                        "project_id," +
                        "city," +
                        "postcode," +
                        "customtext1," +
                        "customtext2," +
                        "customtext3," +
                        "customtext4," +
                        "customtext5," +
                        "customtext6," +
                        "customtext7," +
                        "customtext8," +
                        "customtext9," +
                        "customtext10," +
                        "customtext11," +
                        "customtext12," +
                        "customtext13," +
                        "customtext14," +
                        "customtext15," +
                        "customtext16," +
                        "customtext17," +
                        "customtext18," +
                        "customtext19," +
                        "customtext20," +
                        "customtext21," +
                        "customtext22," +
                        "customtext23," +
                        "customtext24," +
                        "customtext25," +
                        "customtext26," +
                        "customtext27," +
                        "customtext28," +
                        "customtext29," +
                        "customtext30," +
                        "custom1," +
                        "custom2," +
                        "custom3," +
                        "custom4," +
                        "custom5," +
                        "custom6," +
                        "custom7," +
                        "custom8," +
                        "custom9," +
                        "custom10," +
                        "custom11," +
                        "custom12," +
                        "custom13," +
                        "custom14," +
                        "custom15," +
                        "custom16," +
                        "custom17," +
                        "custom18," +
                        "custom19," +
                        "custom20," +
                        "custom21," +
                        "custom22," +
                        "custom23," +
                        "custom24," +
                        "custom25," +
                        "custom26," +
                        "custom27," +
                        "custom28," +
                        "custom29," +
                        "custom30");
            // The service receives the names as one comma-separated string with no spaces.
            query.Add("$filter", filter.ToString());

            // If the first attempt gets a 401, Send calls this lambda again with a renewed
            // authorization, so the same query collection is sent twice.
            ListResponse<Workorder> response = Send(authorization => GetData<ListResponse<Workorder>>(new GetRequestByNameValueCollection("workorder", authorization, query)));

            foreach (Workorder row in response.Rows)
            {
                // The nested Project is never null. When project_id is missing or null, its Id
                // becomes 0.
                yield return new WorkorderDtoResult
                {
                    Id = row.Id,
                    Start = row.Start,
                    Time = row.Time,
                    OrderMarking = row.Ordermarking,
                    ContactPerson = row.Contactperson,
                    ContactPhone = row.Contactphone,
                    ContactEmail = row.Contactemail,
                    Workingsite = row.Workingsite,
                    Description = row.Description,
                    ProjectNumber = row.ProjectNumber,
                    CustomText1 = row.Customtext1,
                    Status = row.Status,
                    City = row.City,
                    Postcode = row.Postcode,
                    Project = new ProjectDtoResult()
                    {
                        Id = row.ProjectId ?? 0,
                        CustomText1 = row.ProjectCustomtext1
                    }
                };
            }
        }

        public IEnumerable<WorkorderCommentsDtoResult> GetNewWorkorderComments(INewWorkorderCommentsDto dto)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// Each handled status posts a small JSON body built by interpolation, where the doubled
        /// braces become literal braces. For example, Id 42 with Cancelled posts { "workorderId":
        /// 42 } to workorder/commands/discard.
        /// </summary>
        public void UpdateWorkorderStatus(IUpdateWorkorderStatusDto dto)
        {
            switch (dto.Status)
            {
                case WorkorderStatus.AwaitingPlanning:
                    Send(authorization => PostData<string>(new PostStringRequest("workorder/commands/reopen", authorization, $"{{ \"workorderId\": {dto.Id} }}")));
                    break;
                case WorkorderStatus.GoingOn:
                    Send(authorization => PostData<string>(new PostObjectRequest("workorder/commands/pause", authorization, $"{{ \"workorderId\": {dto.Id} }}")));
                    break;
                case WorkorderStatus.Completed:
                    // Unlike the other commands, finalize puts the key "id" in its body rather
                    // than "workorderId".
                    Send(authorization => PostData<string>(new PostObjectRequest("workorder/commands/finalize", authorization, $"{{ \"id\": {dto.Id} }}")));
                    break;
                case WorkorderStatus.Cancelled:
                    Send(authorization => PostData<string>(new PostObjectRequest("workorder/commands/discard", authorization, $"{{ \"workorderId\": {dto.Id} }}")));
                    break;
                // InvoiceReady, Invoiced and any value not listed send nothing and return without
                // error.
                case WorkorderStatus.InvoiceReady:
                case WorkorderStatus.Invoiced:
                    break;
                case WorkorderStatus.New:
                    Send(authorization => PostData<string>(new PostObjectRequest("workorder/commands/reset", authorization, $"{{ \"workorderId\": {dto.Id} }}")));
                    break;
                default:
                    break;
            }
        }

        public void AddWorkorderComment(IAddWorkorderCommentDto dto)
        {
            // The workorder id goes in the URL path, and the body is an AddCommentCommand object
            // that carries only the comment text.
            Send(authorization => PostData<string>(new PostObjectRequest($"workorder/{dto.WorkorderId}/comments", authorization, new AddCommentCommand
            {
                Content = dto.Comment
            })));
        }

        public void AddTimeReport(IAddTimeReportDto dto)
        {
            // Status is set to Approved whatever the dto holds. UpdateIfExists is false.
            // Description and date go into both DefaultValues and Data, workorder_id only into
            // DefaultValues, and TimeReportId only into Data.
            ImportTimereportCommand command = new ImportTimereportCommand
            {
                ExternalSystem = dto.ExternalSystem,
                UpdateIfExists = false,
                DefaultValues = new Dictionary<string, object>
                {
                    { "timereport_description", dto.Description },
                    { "timereport_date", dto.Date },
                    { "timereport_status", (int)TimeReportStatus.Approved },
                    { "workorder_id", dto.WorkorderId }
                },
                Data = new ImportTimereportData
                {
                    TimeReportId = dto.TimeReportId,
                    Description = dto.Description,
                    Date = dto.Date,
                    Status = (int)TimeReportStatus.Approved
                }
            };
            Send(authorization => PostData<string>(new PostObjectRequest("timereport/commands/import", authorization, command)));
        }

        public void UploadFile(int workorderId, string path, byte[] bytes)
        {
            // For example, path "docs/report.pdf" gives the endpoint workorder/7/files/docs and
            // the file name report.pdf when workorderId is 7. A path with no directory part leaves
            // the endpoint ending in "files/".
            string endpoint = $"workorder/{workorderId}/files/{System.IO.Path.GetDirectoryName(path)}";
            string fileName = System.IO.Path.GetFileName(path);

            // A new client per upload. BaseAddress lets the relative endpoint resolve against the
            // service address.
            using (HttpClient client = new HttpClient())
            {
                client.BaseAddress = new Uri(_api);
                MelroroToken token = GetToken();

                HttpResponseMessage response = SendUpload(client, token, endpoint, fileName, bytes);
                // SendAsync does not throw on error status codes, so the 401 is detected here
                // rather than through IsUnauthorized. The first response is disposed before the
                // retry, and SendUpload builds a fresh request because an HttpRequestMessage
                // cannot be sent twice.
                if (response.StatusCode == HttpStatusCode.Unauthorized)
                {
                    response.Dispose();
                    token = RenewToken(token);
                    response = SendUpload(client, token, endpoint, fileName, bytes);
                }

                using (response)
                {
                    // Throws HttpRequestException for a second 401 or any other non-success
                    // status. The using block disposes the response in both cases.
                    response.EnsureSuccessStatusCode();
                }
            }
        }

        public IEnumerable<FileInfoResponse> GetNewWorkorderFiles(DateTime fetchFrom)
        {
            // The service returns a plain list here, not a ListResponse. The date is sent through
            // its default ToString formatting.
            return Send(authorization => GetData<List<FileInfoResponse>>(new GetRequestByNameValueCollection("workorder/query/modified-files", authorization, new NameValueCollection()
            {
                { "path", "filer" },
                { "modified", fetchFrom.ToString() }
            })));
        }

        public byte[] DownloadFile(int workorderId, string path)
        {
            // The inner call takes a DownloadFileRequest, so it resolves to the request-taking
            // DownloadFile overload, not to this method. No recursion happens.
            return Send(authorization => DownloadFile(new DownloadFileRequest($"workorder/{workorderId}/files/{path}", authorization, null)));
        }

        public FolderResponse GetWorkorderFiles(int workorderId)
        {
            return Send(authorization => GetData<FolderResponse>(new GetRequest($"workorder/{workorderId}/files/query/folder-structure", authorization)));
        }

        /// <summary>
        /// The token is fetched before the try block, so an authentication failure is not caught
        /// here. The retry runs only once, and any exception from the second call goes to the
        /// caller.
        /// </summary>
        private T Send<T>(Func<IAuthorization, T> send)
        {
            var token = GetToken();

            try
            {
                return send(CreateAuthorization(token));
            }
            catch (RequestException ex) when (IsUnauthorized(ex))
            {
                token = RenewToken(token);
                return send(CreateAuthorization(token));
            }
        }

        private static HttpResponseMessage SendUpload(HttpClient client, MelroroToken token, string endpoint, string fileName, byte[] bytes)
        {
            using (HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Post, endpoint))
            using (MultipartFormDataContent content = new MultipartFormDataContent())
            {
                request.Headers.Authorization = new AuthenticationHeaderValue(token.token_type, token.access_token);
                content.Add(new ByteArrayContent(bytes), "files", fileName);
                request.Content = content;
                // Blocks on the async send, and a failure there surfaces wrapped in an
                // AggregateException. The request and its content are disposed on return, while
                // the caller owns the returned response.
                return client.SendAsync(request).Result;
            }
        }

        internal static bool IsUnauthorized(RequestException e)
        {
            // Returns true only when the inner exception is a WebException whose Response is an
            // HttpWebResponse with status 401. Any other shape returns false.
            return (e.InnerException as WebException)?.Response is HttpWebResponse response
                && response.StatusCode == HttpStatusCode.Unauthorized;
        }

        private static IAuthorization CreateAuthorization(MelroroToken token)
        {
            return new HeaderAuthorization(token.token_type, token.access_token);
        }

        private MelroroToken GetToken()
        {
            // The store receives a factory that authenticates against Authentication/token with
            // the stored username and password.
            return MelroroTokenStore.GetToken(_tokenKey, () => Authenticate<MelroroToken>(new AuthenticateRequest("Authentication/token", _username, _password)));
        }

        private MelroroToken RenewToken(MelroroToken rejectedToken)
        {
            _logger?.LogWarning("The MELRORO API {Api} rejected the cached token. The sync gets a new token and sends the request again.", _api);
            // The rejected token is passed together with the key before GetToken is asked again.
            MelroroTokenStore.Invalidate(_tokenKey, rejectedToken);
            return GetToken();
        }
    }
}
