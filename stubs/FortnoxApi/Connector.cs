// Stand-in for the vendored Fortnox API library (ZalsaLio.ExternalSync.Fortnox.APILibrary), which is
// not to be had: only the connectors, entities and members its callers use. Each call sends a real
// JSON request in the Fortnox REST shape ({base}/3/{resource}, body {"Entity":{...}}) to
// ConnectionSettings.BaseUrl.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.Net.Http;
using System.Reflection;
using System.Runtime.Serialization;
using System.Text;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities;

namespace ZalsaLio.ExternalSync.Fortnox.APILibrary
{
    public static class ConnectionCredentials
    {
        public static string AccessToken { get; set; }
        public static string ClientSecret { get; set; }
        public static bool UseOauth { get; set; }
        public static string OauthAccessToken { get; set; }
        public static string OauthRefreshToken { get; set; }
        public static DateTime OauthExpires { get; set; }
        /// <summary>Called before a request once OauthExpires has passed.</summary>
        public static Action RefreshToken { get; set; }
    }

    public static class ConnectionSettings
    {
        /// <summary>Environment FORTNOX_API_URL, else app setting FortnoxApiUrl, else the Fortnox API.</summary>
        public static string BaseUrl { get; set; } = Environment.GetEnvironmentVariable("FORTNOX_API_URL")
            ?? ConfigurationManager.AppSettings["FortnoxApiUrl"] ?? "https://api.fortnox.se";
        public static int Timeout { get; set; } = 300000;
    }

    public class ErrorInformation
    {
        public string Error { get; set; }
        public string Message { get; set; }
        public string Code { get; set; }
    }

    public abstract class BaseConnector
    {
        internal static readonly JsonSerializerSettings Json = new JsonSerializerSettings { NullValueHandling = NullValueHandling.Ignore, Converters = { new EnumConverter(), new TextConverter() } };
        private static readonly HttpClient Client = new HttpClient { Timeout = System.Threading.Timeout.InfiniteTimeSpan };

        /// <summary>The JSON of the last request and response.</summary>
        public string RequestXml { get; set; }
        public string ResponseXml { get; set; }
        public ErrorInformation Error { get; protected set; }
        public bool HasError => Error != null;
        protected string Resource;

        protected BaseConnector(string resource) { Resource = resource; }

        protected virtual IEnumerable<KeyValuePair<string, string>> Parameters() => Enumerable.Empty<KeyValuePair<string, string>>();

        /// <summary>Sends one request to {base}/3/{path}; returns the parsed response, or null with Error set.</summary>
        protected JObject Send(HttpMethod method, string path, object body = null, bool withParameters = false, HttpContent content = null)
        {
            RequestXml = body == null ? null : JsonConvert.SerializeObject(body, Json);
            var bytes = Download(path, method, content ?? (body == null ? null : new StringContent(RequestXml, Encoding.UTF8, "application/json")), withParameters);
            if (bytes == null) return null;
            try
            {
                return ResponseXml.Trim().Length == 0 ? new JObject() : Parse(ResponseXml);
            }
            catch (JsonException ex)
            {
                Error = new ErrorInformation { Error = "1", Message = ex.Message, Code = "0" };
                return null;
            }
        }

        /// <summary>The response body of one request, or null with Error set when it fails.</summary>
        protected byte[] Download(string path, HttpMethod method = null, HttpContent content = null, bool withParameters = false)
        {
            Error = null;
            var query = withParameters ? string.Join("&", Parameters().Where(p => !string.IsNullOrEmpty(p.Value)).Select(p => p.Key + "=" + Uri.EscapeDataString(p.Value))) : "";
            var request = new HttpRequestMessage(method ?? HttpMethod.Get, ConnectionSettings.BaseUrl.TrimEnd('/') + "/3/" + path + (query.Length > 0 ? (path.Contains("?") ? "&" : "?") + query : "")) { Content = content };
            if (ConnectionCredentials.UseOauth)
            {
                if (ConnectionCredentials.OauthExpires <= DateTime.Now) ConnectionCredentials.RefreshToken?.Invoke();
                request.Headers.Add("Authorization", "Bearer " + ConnectionCredentials.OauthAccessToken);
            }
            else
            {
                request.Headers.TryAddWithoutValidation("Access-Token", ConnectionCredentials.AccessToken);
                request.Headers.TryAddWithoutValidation("Client-Secret", ConnectionCredentials.ClientSecret);
            }
            request.Headers.Add("Accept", "application/json");
            try
            {
                using (var cancel = new System.Threading.CancellationTokenSource(ConnectionSettings.Timeout))
                using (var response = Client.SendAsync(request, cancel.Token).GetAwaiter().GetResult())
                {
                    var bytes = response.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult();
                    ResponseXml = Encoding.UTF8.GetString(bytes);
                    if (response.IsSuccessStatusCode) return bytes;
                    JObject info = null;
                    try { info = Parse(ResponseXml).GetValue("ErrorInformation", StringComparison.OrdinalIgnoreCase) as JObject; } catch (JsonException) { }
                    info = info ?? new JObject();
                    Error = new ErrorInformation
                    {
                        Error = (string)info.GetValue("error", StringComparison.OrdinalIgnoreCase) ?? ((int)response.StatusCode).ToString(),
                        Message = (string)info.GetValue("message", StringComparison.OrdinalIgnoreCase) ?? response.ReasonPhrase,
                        Code = (string)info.GetValue("code", StringComparison.OrdinalIgnoreCase) ?? "0",
                    };
                }
            }
            catch (Exception ex) when (ex is HttpRequestException || ex is OperationCanceledException)
            {
                Error = new ErrorInformation { Error = "1", Message = ex.Message, Code = "0" };
            }
            return null;
        }

        /// <summary>Dates stay text, as the entities hold them.</summary>
        private static JObject Parse(string text) => JObject.Load(new JsonTextReader(new System.IO.StringReader(text)) { DateParseHandling = DateParseHandling.None });

        protected static string E(string value) => Uri.EscapeDataString(value ?? "");

        protected T Read<T>(JObject json, string key) => json?[key] == null ? default(T) : json[key].ToObject<T>(JsonSerializer.Create(Json));
    }

    /// <summary>Reads a JSON true/false into a text property as "true"/"false", as callers compare it.</summary>
    internal class TextConverter : JsonConverter
    {
        public override bool CanWrite => false;
        public override bool CanConvert(Type objectType) => objectType == typeof(string);
        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) =>
            reader.TokenType == JsonToken.Boolean ? ((bool)reader.Value ? "true" : "false") : reader.TokenType == JsonToken.Null ? null : Convert.ToString(reader.Value, System.Globalization.CultureInfo.InvariantCulture);
        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) => throw new NotSupportedException();
    }

    /// <summary>Enums as text: the first member with the value (or its EnumMember value) is written, and any member name is read.</summary>
    internal class EnumConverter : JsonConverter
    {
        public override bool CanConvert(Type objectType) => (Nullable.GetUnderlyingType(objectType) ?? objectType).IsEnum;

        private static string Name(FieldInfo field) => field.GetCustomAttribute<EnumMemberAttribute>()?.Value ?? field.Name;

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer) =>
            writer.WriteValue(Name(value.GetType().GetFields(BindingFlags.Public | BindingFlags.Static).First(f => f.GetValue(null).Equals(value))));

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer) =>
            reader.TokenType == JsonToken.Null ? null : (Nullable.GetUnderlyingType(objectType) ?? objectType).GetFields(BindingFlags.Public | BindingFlags.Static)
                .FirstOrDefault(f => string.Equals(Name(f), Convert.ToString(reader.Value), StringComparison.OrdinalIgnoreCase))?.GetValue(null);
    }

    /// <summary>Find/Get/Create/Update for one resource: {"Entity":{...}} and {"Entities":[...],"MetaInformation":{...}}.</summary>
    public abstract class EntityConnector<TEntity, TEntities, TSort> : BaseConnector where TEntities : EntityCollection, new() where TSort : struct
    {
        private readonly string _entityKey, _listKey;
        private readonly Func<TEntity, string> _id;

        protected EntityConnector(string resource, Func<TEntity, string> id, string listKey = null) : base(resource)
        {
            _entityKey = typeof(TEntity).Name;
            _listKey = listKey ?? typeof(TEntities).Name;
            _id = id;
        }

        public TSort? SortBy { get; set; }
        public Sort.Order? SortOrder { get; set; }
        public int Page { get; set; }
        public int Limit { get; set; }
        public DateTime LastModified { get; set; }
        public string FinancialYearID { get; set; }
        public string FromDate { get; set; }
        public string ToDate { get; set; }

        protected override IEnumerable<KeyValuePair<string, string>> Parameters()
        {
            yield return P("sortby", SortBy?.ToString().ToLowerInvariant());
            yield return P("sortorder", SortOrder?.ToString().ToLowerInvariant());
            yield return P("page", Page > 0 ? Page.ToString() : null);
            yield return P("limit", Limit > 0 ? Limit.ToString() : null);
            yield return P("lastmodified", LastModified > DateTime.MinValue ? LastModified.ToString("yyyy-MM-dd HH:mm") : null);
            yield return P("financialyear", FinancialYearID);
            yield return P("fromdate", FromDate);
            yield return P("todate", ToDate);
        }

        protected static KeyValuePair<string, string> P(string key, string value) => new KeyValuePair<string, string>(key, value);

        public TEntities Find()
        {
            var json = Send(HttpMethod.Get, Resource, withParameters: true);
            if (json == null) return null;
            var result = new TEntities();
            var meta = json["MetaInformation"];
            if (meta != null)
            {
                result.TotalResources = (int?)meta["@TotalResources"] ?? 0;
                result.TotalPages = (int?)meta["@TotalPages"] ?? 0;
                result.CurrentPage = (int?)meta["@CurrentPage"] ?? 0;
            }
            result.SetItems(json[_listKey]);
            return result;
        }

        public TEntity Get(string id) => Read<TEntity>(Send(HttpMethod.Get, Resource + "/" + E(id)), _entityKey);

        public TEntity Create(TEntity entity) => Read<TEntity>(Send(HttpMethod.Post, Resource, Wrap(entity)), _entityKey);

        public TEntity Update(TEntity entity) => Read<TEntity>(Send(HttpMethod.Put, Resource + "/" + E(_id(entity)), Wrap(entity)), _entityKey);

        public void Delete(string id) => Send(HttpMethod.Delete, Resource + "/" + E(id));

        protected TEntity Action(string id, string action, HttpMethod method = null) => Read<TEntity>(Send(method ?? HttpMethod.Put, Resource + "/" + E(id) + "/" + action), _entityKey);

        private Dictionary<string, object> Wrap(TEntity entity) => new Dictionary<string, object> { { _entityKey, entity } };
    }
}

namespace ZalsaLio.ExternalSync.Fortnox.APILibrary.Entities
{
    /// <summary>A page of a Find: the list property of each subclass holds the items.</summary>
    public abstract class EntityCollection
    {
        public int TotalResources { get; set; }
        public int TotalPages { get; set; }
        public int CurrentPage { get; set; }
        internal abstract void SetItems(JToken items);
    }

    public abstract class EntityCollection<T> : EntityCollection
    {
        protected List<T> Items = new List<T>();
        internal override void SetItems(JToken items) => Items = items?.ToObject<List<T>>(JsonSerializer.Create(BaseConnector.Json)) ?? new List<T>();
    }
}
