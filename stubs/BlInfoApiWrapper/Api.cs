// Stand-in for the BlInfoApiWrapper SDK (Björn Lundén "bla-api" client), which is not to be had: only
// the sessions, stores and DTOs that ZalsaLioExternalSyncBL calls. Each call sends a real JSON request (camelCase) to
// SessionFactory.BaseUrl (environment BLINFO_API_URL, else app setting BlInfoApiUrl, else
// https://apigateway.blinfo.se): Connect posts client_credentials to {base}/auth/oauth/v2/token;
// GetClientsAsync gets {base}/bla-api/v1/common/clients; a store posts (or puts) to
// {base}/bla-api/v1/sp/{store} with the bearer token and the client's public key as User-Key, a
// document as multipart/form-data. A failed status throws HttpRequestException with the body.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Threading.Tasks;
using BlInfoApiWrapper.Dto;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace BlInfoApiWrapper
{
    public static class SessionFactory
    {
        public static string BaseUrl { get; set; } = (Environment.GetEnvironmentVariable("BLINFO_API_URL")
            ?? ConfigurationManager.AppSettings["BlInfoApiUrl"] ?? "https://apigateway.blinfo.se").TrimEnd('/');

        public static AuthenticationSession GetAuthenticationSession(string clientId, string clientSecret) => new AuthenticationSession(clientId, clientSecret);

        public static ClientSession GetClientSession(AuthenticationSession session, string publicKey) => new ClientSession(session, publicKey);
    }

    public class AuthenticationSession
    {
        readonly string _clientId, _clientSecret;
        internal string Token;

        internal AuthenticationSession(string clientId, string clientSecret)
        {
            _clientId = clientId;
            _clientSecret = clientSecret;
            CommonStore = new CommonStore(new Rest(this, null));
        }

        public CommonStore CommonStore { get; }

        public async Task<bool> Connect()
        {
            using (var client = new HttpClient())
            {
                var response = await client.PostAsync(SessionFactory.BaseUrl + "/auth/oauth/v2/token", new FormUrlEncodedContent(new Dictionary<string, string>
                    { { "grant_type", "client_credentials" }, { "client_id", _clientId }, { "client_secret", _clientSecret } }));
                if (!response.IsSuccessStatusCode) return false;
                Token = JsonConvert.DeserializeAnonymousType(await response.Content.ReadAsStringAsync(), new { access_token = "" }).access_token;
                return !string.IsNullOrEmpty(Token);
            }
        }
    }

    class Rest
    {
        static readonly JsonSerializerSettings Json = new JsonSerializerSettings { ContractResolver = new CamelCasePropertyNamesContractResolver(), NullValueHandling = NullValueHandling.Ignore };
        readonly AuthenticationSession _session;
        readonly string _publicKey;

        public Rest(AuthenticationSession session, string publicKey)
        {
            _session = session;
            _publicKey = publicKey;
        }

        public Task<T> Send<T>(HttpMethod method, string path, object body) =>
            Send<T>(method, path, body == null ? null : new StringContent(JsonConvert.SerializeObject(body, Json), System.Text.Encoding.UTF8, "application/json"));

        public async Task<T> Send<T>(HttpMethod method, string path, HttpContent content)
        {
            using (var client = new HttpClient())
            {
                var request = new HttpRequestMessage(method, SessionFactory.BaseUrl + "/bla-api/v1/" + path) { Content = content };
                request.Headers.Authorization = new AuthenticationHeaderValue("Bearer", _session.Token);
                if (_publicKey != null) request.Headers.Add("User-Key", _publicKey);
                var response = await client.SendAsync(request);
                var text = await response.Content.ReadAsStringAsync();
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException($"{(int)response.StatusCode} {response.ReasonPhrase}: {text}");
                return JsonConvert.DeserializeObject<T>(text, Json);
            }
        }
    }

    public class ClientSession
    {
        internal ClientSession(AuthenticationSession session, string publicKey)
        {
            var rest = new Rest(session, publicKey);
            ProjectStore = new ProjectStore(rest);
            CustomerStore = new CustomerStore(rest);
            SupplierStore = new SupplierStore(rest);
            SupplierInvoiceStore = new SupplierInvoiceStore(rest);
            OrderStore = new OrderStore(rest);
            JournalStore = new JournalStore(rest);
            DocumentStore = new DocumentStore(rest);
        }

        public ProjectStore ProjectStore { get; }
        public CustomerStore CustomerStore { get; }
        public SupplierStore SupplierStore { get; }
        public SupplierInvoiceStore SupplierInvoiceStore { get; }
        public OrderStore OrderStore { get; }
        public JournalStore JournalStore { get; }
        public DocumentStore DocumentStore { get; }
    }

    public abstract class Store
    {
        internal readonly Rest Rest;
        internal Store(Rest rest) { Rest = rest; }
    }

    public class CommonStore : Store
    {
        internal CommonStore(Rest rest) : base(rest) { }
        public Task<IEnumerable<GetClientResponseItem>> GetClientsAsync() => Rest.Send<IEnumerable<GetClientResponseItem>>(HttpMethod.Get, "common/clients", (object)null);
    }

    public class ProjectStore : Store
    {
        internal ProjectStore(Rest rest) : base(rest) { }
        public Task<PostProjectResponseItem> Post(PostProjectRequestItem item) => Rest.Send<PostProjectResponseItem>(HttpMethod.Post, "sp/project", item);
        public Task<PutProjectResponseItem> Put(PutProjectRequestItem item) => Rest.Send<PutProjectResponseItem>(HttpMethod.Put, "sp/project/" + item.Id, item);
    }

    public class CustomerStore : Store
    {
        internal CustomerStore(Rest rest) : base(rest) { }
        public Task<PostCustomerResponseItem> Post(PostCustomerRequestItem item) => Rest.Send<PostCustomerResponseItem>(HttpMethod.Post, "sp/customer", item);
        public Task<PutCustomerResponseItem> Put(PutCustomerRequestItem item) => Rest.Send<PutCustomerResponseItem>(HttpMethod.Put, "sp/customer/" + item.Id, item);
    }

    public class SupplierStore : Store
    {
        internal SupplierStore(Rest rest) : base(rest) { }
        public Task<PostSupplierResponseItem> Post(PostSupplierRequestItem item) => Rest.Send<PostSupplierResponseItem>(HttpMethod.Post, "sp/supplier", item);
    }

    public class SupplierInvoiceStore : Store
    {
        internal SupplierInvoiceStore(Rest rest) : base(rest) { }
        public Task<PostSupplierInvoiceResponseItem> Post(PostSupplierInvoiceRequestItem item) => Rest.Send<PostSupplierInvoiceResponseItem>(HttpMethod.Post, "sp/supplierinvoice", item);
    }

    public class OrderStore : Store
    {
        internal OrderStore(Rest rest) : base(rest) { }
        public Task<PostOrderResponseItem> PostAsync(PostOrderRequestItem item) => Rest.Send<PostOrderResponseItem>(HttpMethod.Post, "sp/order", item);
    }

    public class JournalStore : Store
    {
        internal JournalStore(Rest rest) : base(rest) { }
        public Task<PostJournalResponseItem> PostAsync(PostJournalRequestItem item) => Rest.Send<PostJournalResponseItem>(HttpMethod.Post, "sp/journal", item);
    }

    public class DocumentStore : Store
    {
        internal DocumentStore(Rest rest) : base(rest) { }

        public Task<PostDocumentResponseItem> Post(byte[] document, string name, string fileName)
        {
            var content = new MultipartFormDataContent { { new ByteArrayContent(document), name, fileName } };
            return Rest.Send<PostDocumentResponseItem>(HttpMethod.Post, "sp/document", content);
        }
    }
}
