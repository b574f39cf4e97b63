/*
 * Talks to an XML REST service under v1/api. Every request first logs in with the stored user name
 * and password to get a token, then sends the call with that token in an Access-Token header. List
 * calls go through GetPagedResult, which repeats GetAsync with a rising offset until a page comes
 * back empty; single-item reads use GetAsync directly, and updates send a PUT. Replies are read
 * with XmlSerializer in DeserializeXml. On a failed status, the reads and the login parse an
 * errormessage body and throw FastApiException, while the updates throw it with the reason phrase.
 * The case update builds its XML from a fixed template instead of serializing the object.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Security;
using System.Text;
using System.Threading.Tasks;
using System.Xml;
using System.Xml.Serialization;
using ZalsaLio.ExternalSync.FastAPI.Api.Extensions;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Case;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Errand;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Order;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Property;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Space;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2SpatiSystem;
using ZalsaLio.ExternalSync.FastAPI.Api.Schema.Fi2Structure;

namespace ZalsaLio.ExternalSync.FastAPI.Api
{
    /// <summary>
    /// Keeps no token between calls, so each request, including each page of a list, is preceded by
    /// its own login request.
    /// </summary>
    public class FastApiClient : IFastApiClient
    {
        /// <summary>
        /// Relative paths such as v1/api/fi2case/ resolve against this client's BaseAddress, which
        /// Create sets.
        /// </summary>
        private readonly HttpClient _httpClient;
        /// <summary>
        /// Kept for every login; GetAccessToken URL-encodes both before putting them in the query.
        /// </summary>
        private readonly string _username;
        private readonly string _password;

        /// <summary>
        /// Logs in with a GET and returns the Text of the FastApiAccessToken document in the reply.
        /// On a failed status the body is parsed as an Errormessage and FastApiException is thrown;
        /// a body that does not fit the expected type throws XmlParsingException instead.
        /// </summary>
        private async Task<string> GetAccessToken()
        {
            // UrlEncode keeps characters such as & and = in the password from splitting the query;
            // a space becomes +.
            var request = new HttpRequestMessage(HttpMethod.Get, $"v1/api/login?user={WebUtility.UrlEncode(_username)}&password={WebUtility.UrlEncode(_password)}");

            var response = await _httpClient.SendAsync(request);
            var responseText = await response.Content.ReadAsStringAsync();

            if (!response.IsSuccessStatusCode)
                throw new FastApiException(DeserializeXml<Errormessage>(responseText));
            return DeserializeXml<FastApiAccessToken>(responseText).Text;
        }

        /// <summary>
        /// Takes the client as given; its BaseAddress must already point at the service root, or
        /// the relative paths below cannot be sent.
        /// </summary>
        public FastApiClient(HttpClient httpClient, string username, string password)
        {
            _httpClient = httpClient;
            _username = username;
            _password = password;
        }

        /// <summary>
        /// Sets the base address on a factory-made client. Relative paths resolve by Uri rules, so
        /// a base with a path part needs a trailing slash or its last segment is replaced.
        /// </summary>
        public static IFastApiClient Create(IHttpClientFactory httpClientFactory, Uri apiBaseUri, string username, string password)
        {
            var client = httpClientFactory.CreateClient();
            client.BaseAddress = apiBaseUri;
            return new FastApiClient(client, username, password);
        }

        /// <summary>
        /// Fetches every case whose CreatedDate value passes the filter against fetchFrom's date.
        /// The yyyy-MM-dd format drops the time of day, so a fetchFrom in the afternoon filters on
        /// the same day as one at midnight.
        /// </summary>
        public async Task<IEnumerable<Fi2Case>> GetCasesAsync(DateTime fetchFrom)
        {
            var querystring = new Dictionary<string, object>
            {
                {"filter", $"fi2case_value.fi2value_code[CreatedDate]>:'{fetchFrom:yyyy-MM-dd}'"}
            };

            // The dictionary is new on each call because GetPagedResult writes the offset into it.
            return await GetPagedResult<CasesResponse, Fi2Case>("v1/api/fi2case/", querystring, x => x.Fi2Case);
        }

        /// <summary>
        /// Same date filter and paging as GetCasesAsync, applied to order CreatedDate values.
        /// </summary>
        public async Task<IEnumerable<Fi2Order>> GetOrdersAsync(DateTime fetchFrom)
        {
            var querystring = new Dictionary<string, object>
            {
                {"filter", $"fi2order_value.fi2value_code[CreatedDate]>:'{fetchFrom:yyyy-MM-dd}'"}
            };

            return await GetPagedResult<OrdersResponse, Fi2Order>("v1/api/fi2order/", querystring, x => x.Fi2Order);
        }

        /// <summary>
        /// Same as GetCasesAsync, for errands.
        /// </summary>
        public async Task<IEnumerable<Fi2Errand>> GetErrandsAsync(DateTime fetchFrom)
        {
            var querystring = new Dictionary<string, object>
            {
                {"filter", $"fi2errand_value.fi2value_code[CreatedDate]>:'{fetchFrom:yyyy-MM-dd}'"}
            };

            return await GetPagedResult<ErrandResponse, Fi2Errand>("v1/api/fi2errand/", querystring, x => x.Fi2Errand);
        }

        /// <summary>
        /// Single-object reads put the id straight into the path; a failed status throws
        /// FastApiException from GetAsync.
        /// </summary>
        public async Task<Fi2Property> GetFi2PropertyAsync(string id)
        {
            return await GetAsync<Fi2Property>($"v1/api/fi2property/{id}");
        }

        public async Task<Fi2Structure> GetFi2StructureAsync(string id)
        {
            return await GetAsync<Fi2Structure>($"v1/api/fi2structure/{id}");
        }

        public async Task<Fi2SpatiSystem> GetFi2SpatiSystemAsync(string id)
        {
            return await GetAsync<Fi2SpatiSystem>($"v1/api/fi2spatisystem/{id}");
        }

        public async Task<Fi2Space> GetFi2SpaceAsync(string id)
        {
            return await GetAsync<Fi2Space>($"v1/api/fi2space/{id}");
        }

        public async Task<Fi2Case> GetFi2CaseAsync(string id)
        {
            return await GetAsync<Fi2Case>($"v1/api/fi2case/{id}");
        }

        /// <summary>
        /// Has no filter, so it pages through all properties with only the offset parameter.
        /// </summary>
        public async Task<IEnumerable<Fi2Property>> GetFi2PropertiesAsync()
        {
            return await GetPagedResult<PropertyResponse, Fi2Property>("v1/api/fi2property/", new Dictionary<string, object>(),
                x => x.Fi2Properties);
        }

        public async Task<IEnumerable<Fi2Structure>> GetFi2StructuresAsync()
        {
            return await GetPagedResult<StructureResponse, Fi2Structure>("v1/api/fi2structure/", new Dictionary<string, object>(),
                x => x.Fi2Structures);
        }

        public async Task<IEnumerable<Fi2SpatiSystem>> GetFi2SpatiSystemsAsync()
        {
            return await GetPagedResult<Fi2SpatiSystemResponse, Fi2SpatiSystem>("v1/api/fi2spatisystem/", new Dictionary<string, object>(),
                x => x.Fi2Spatisystem);
        }

        public async Task<IEnumerable<Fi2Space>> GetFi2SpacesAsync()
        {
            return await GetPagedResult<Fi2SpaceResponse, Fi2Space>("v1/api/fi2space/", new Dictionary<string, object>(),
                x => x.Fi2Spaces);
        }

        /// <summary>
        /// Only the id, case number, the ChangedBy, ChangedDate, CreatedBy, CreatedDate and ETag
        /// values, Description and Comment texts, registration date, category, status and
        /// fi2spatisystem parent id come from the case. Everything else is fixed text in the
        /// template. Fi2CaseIds, Fi2CaseDescr, Fi2CaseCategory, Fi2CaseStatus and
        /// Fi2CaseParentobject must be non-null, or building the text throws. A missing value,
        /// description, comment or parent is written as an empty element.
        /// </summary>
        public async Task Update(Fi2Case @case)
        {
            // Picks the first value with the given code and XML-escapes it, so & < > " and ' in
            // user text become entities and keep the template well-formed.
            string Value(string code) => SecurityElement.Escape(@case.Fi2CaseValue?.FirstOrDefault(x => x.Fi2ValueCode == code)?.Fi2ValueValue);
            // The registration date is written as yyyy-MM-dd, so any time part is not sent.
            var content =
                $@"<fi2case id=""{@case.Id}"" xmlns=""http://www.fi2.se/schemas/1.31"">
    <fi2case_ids>
        <fi2_id usage=""CaseNumber"">{@case.Fi2CaseIds.Fi2Id.Text}</fi2_id>
    </fi2case_ids>
    <fi2case_value>
        <fi2value_code>ChangedBy</fi2value_code>
        <fi2value_scheme>
            <fi2scheme_id>VB001_005_001</fi2scheme_id>
            <fi2scheme_name>Tillåtna värden för alla typer av fi2objekt</fi2scheme_name>
            <fi2scheme_url>http://www.fi2.se/valuelist/VB001_005_001.xml</fi2scheme_url>
        </fi2value_scheme>
        <fi2value_value>{Value("ChangedBy")}</fi2value_value>
    </fi2case_value>
    <fi2case_value>
        <fi2value_code>ChangedDate</fi2value_code>
        <fi2value_scheme>
            <fi2scheme_id>VB001_005_001</fi2scheme_id>
            <fi2scheme_name>Tillåtna värden för alla typer av fi2objekt</fi2scheme_name>
            <fi2scheme_url>http://www.fi2.se/valuelist/VB001_005_001.xml</fi2scheme_url>
        </fi2value_scheme>
        <fi2value_value>{Value("ChangedDate")}</fi2value_value>
    </fi2case_value>
    <fi2case_value>
        <fi2value_code>CreatedBy</fi2value_code>
        <fi2value_scheme>
            <fi2scheme_id>VB001_005_001</fi2scheme_id>
            <fi2scheme_name>Tillåtna värden för alla typer av fi2objekt</fi2scheme_name>
            <fi2scheme_url>http://www.fi2.se/valuelist/VB001_005_001.xml</fi2scheme_url>
        </fi2value_scheme>
        <fi2value_value>{Value("CreatedBy")}</fi2value_value>
    </fi2case_value>
    <fi2case_value>
        <fi2value_code>CreatedDate</fi2value_code>
        <fi2value_scheme>
            <fi2scheme_id>VB001_005_001</fi2scheme_id>
            <fi2scheme_name>Tillåtna värden för alla typer av fi2objekt</fi2scheme_name>
            <fi2scheme_url>http://www.fi2.se/valuelist/VB001_005_001.xml</fi2scheme_url>
        </fi2value_scheme>
        <fi2value_value>{Value("CreatedDate")}</fi2value_value>
    </fi2case_value>
    <fi2case_value>
        <fi2value_code>ETag</fi2value_code>
        <fi2value_scheme>
            <fi2scheme_id>VB001_005_001</fi2scheme_id>
            <fi2scheme_name>Tillåtna värden för alla typer av fi2objekt</fi2scheme_name>
            <fi2scheme_url>http://www.fi2.se/valuelist/VB001_005_001.xml</fi2scheme_url>
        </fi2value_scheme>
        <fi2value_value>{Value("ETag")}</fi2value_value>
    </fi2case_value>
    <fi2case_descr lang=""sv"" usage=""Description"">{SecurityElement.Escape(@case.Fi2CaseDescr.FirstOrDefault(x => x.Usage == "Description")?.Text)}</fi2case_descr>
    <fi2case_descr lang=""sv"" usage=""Comment"">{SecurityElement.Escape(@case.Fi2CaseDescr.FirstOrDefault(x => x.Usage == "Comment")?.Text)}</fi2case_descr>
    <fi2case_registrationdate>{@case.Fi2CaseRegistrationdate:yyyy-MM-dd}</fi2case_registrationdate>
    <fi2case_category>
        <fi2class_code>{@case.Fi2CaseCategory.Fi2ClassCode}</fi2class_code>
        <fi2class_scheme>
            <fi2scheme_id>Class_Fi2CaseCategoryType_01</fi2scheme_id>
            <fi2scheme_name>Ärendetyp Felanmälningar</fi2scheme_name>
            <fi2scheme_url>http://www.fastapi.se/lists/classlist/Class_Fi2CaseCategoryType_01.xml</fi2scheme_url>
        </fi2class_scheme>
    </fi2case_category>
    <fi2case_status>
        <fi2class_code>{@case.Fi2CaseStatus.Fi2ClassCode}</fi2class_code>
        <fi2class_scheme>
            <fi2scheme_id>Class_Fi2CaseStatus_01</fi2scheme_id>
            <fi2scheme_name>Status Felanmälningar</fi2scheme_name>
            <fi2scheme_url>http://www.fastapi.se/lists/classlist/Class_Fi2CaseStatus_01.xml</fi2scheme_url>
        </fi2class_scheme>
    </fi2case_status>
    <fi2case_parentobject fi2item=""fi2spatisystem"">
        <fi2parent_ids>
            <fi2_id>{@case.Fi2CaseParentobject.FirstOrDefault(x => x.Fi2Item == "fi2spatisystem")?.Fi2ParentIds.Fi2Id}</fi2_id>
        </fi2parent_ids>
    </fi2case_parentobject>
</fi2case>";
            // The token is fetched only after the body is built, so a null required part throws
            // before any network call.
            var request = new HttpRequestMessage(HttpMethod.Put, $"v1/api/fi2case/{@case.Id}");
            request.Content = new StringContent(content, Encoding.UTF8, "application/xml");
            request.Headers.Add("Access-Token", await GetAccessToken());

            var response = await _httpClient.SendAsync(request);

            // Any 2xx status counts as success, and the reply body is not read.
            if (response.IsSuccessStatusCode) return;

            // Only the reason phrase is carried, unlike the order update, which adds the body
            // text.
            throw new FastApiException(response.ReasonPhrase);
        }

        public async Task Update(Fi2Order order)
        {
            // The order's XML comes from the SerializeToXml extension rather than from a template.
            var request = new HttpRequestMessage(HttpMethod.Put, $"v1/api/fi2order/{order.Id}");
            request.Content = new StringContent(order.SerializeToXml(), Encoding.UTF8, "application/xml");
            request.Headers.Add("Access-Token", await GetAccessToken());

            var response = await _httpClient.SendAsync(request);

            if (response.IsSuccessStatusCode) return;

            // The body is appended as is, so the message holds whatever the service returned.
            var content = await response.Content.ReadAsStringAsync();
            throw new FastApiException($"{response.ReasonPhrase}: {content}");
        }

        public async Task<Fi2Order> GetOrderAsync(string id)
        {
            return await GetAsync<Fi2Order>($"v1/api/fi2order/{id}");
        }

        /// <summary>
        /// Joins each pair as key=value with &amp; after a ?; for example, filter and offset 0 give
        /// ?filter=...&amp;offset=0. An empty dictionary gives the bare path.
        /// </summary>
        private async Task<T> GetAsync<T>(string uriPath, Dictionary<string, object> querystring)
        {
            var uriQuerystring = querystring.Keys.Any()
                ? $"?{string.Join("&", querystring.Select(x => $"{x.Key}={x.Value}"))}"
                : string.Empty;
            return await GetAsync<T>(uriPath + uriQuerystring);
        }


        /// <summary>
        /// Sends an authenticated GET and parses the body as T on success. On failure the body must
        /// be an errormessage document; anything else surfaces as XmlParsingException rather than
        /// FastApiException.
        /// </summary>
        private async Task<T> GetAsync<T>(string uri)
        {
            var request = new HttpRequestMessage(HttpMethod.Get, uri);

            request.Headers.Add("Access-Token", await GetAccessToken());

            var response = await _httpClient.SendAsync(request);
            var responseText = await response.Content.ReadAsStringAsync();

            if (response.IsSuccessStatusCode)
                return DeserializeXml<T>(responseText);
            throw new FastApiException(DeserializeXml<Errormessage>(responseText));
        }

        /// <summary>
        /// Collects all pages from an offset-based list endpoint and changes the caller's
        /// dictionary by writing the offset into it. Example: pages of 100, 100 and 37 items are
        /// asked for at offsets 0, 100 and 200; a fourth request at 237 returns none, and the loop
        /// ends with 237 items.
        /// </summary>
        private async Task<IEnumerable<TItem>> GetPagedResult<TResponse, TItem>(string endpoint,
            Dictionary<string, object> querystring, Func<TResponse, IEnumerable<TItem>> selector)
        {
            var results = new List<TItem>();
            var offset = 0;
            while (true)
            {
                querystring["offset"] = offset;
                var response = await GetAsync<TResponse>(endpoint, querystring);
                // The selector picks the item list out of the page wrapper; ToList fixes it so the
                // emptiness check, AddRange and Count all see one enumeration.
                var items = selector(response).ToList();

                // Only an empty page ends the loop, so a short page still triggers one more
                // request.
                if (!items.Any()) break;
                results.AddRange(items);
                offset += items.Count();
            }

            return results;
        }

        /// <summary>
        /// Parses a string into T with XmlSerializer. Any failure, from malformed XML to a
        /// mismatched root element, is rethrown as XmlParsingException carrying the target type and
        /// the original exception.
        /// </summary>
        private static T DeserializeXml<T>(string responseText)
        {
            // Deserialize response
            try
            {
                using (var strReader = new StringReader(responseText))
                    using (var reader = new XmlTextReader(strReader))
                    {
                        // A document with a DOCTYPE is refused, so it fails here and its DTD is
                        // never processed.
                        reader.DtdProcessing = DtdProcessing.Prohibit;
                        var serializer = new XmlSerializer(typeof(T));
                        return (T)serializer.Deserialize(reader);
                    }
            }
            catch (Exception ex)
            {
                throw new XmlParsingException(responseText, typeof(T), ex);
            }
        }

        private static string Serialize<T>(T entity)
        {
            var serializer = new XmlSerializer(typeof(T));
            using (var sw = new StringWriter())
                using (var writer = XmlWriter.Create(sw))
                {
                    serializer.Serialize(writer, entity);
                    return sw.ToString();
                }
        }
    }

    /// <summary>
    /// The message names only the target type; the inner exception holds the parser's reason.
    /// </summary>
    public class XmlParsingException : Exception
    {
        public XmlParsingException(string xml, Type t, Exception inner) : base($"Unable to parse xml to {t.Name}", inner)
        {
        }
    }

    public class FastApiException : Exception
    {
        /// <summary>
        /// Only the friendly message is kept; the error code and other fields of the errormessage
        /// are not copied.
        /// </summary>
        public FastApiException(Errormessage errormessage) : base(errormessage.Friendlymessage)
        {
        }

        public FastApiException(string error) : base(error)
        {
        }
    }
}
