// Stand-in for the GraphQL.Client and GraphQL.Client.Serializer.Newtonsoft packages, which are not
// served here. Only the members the project calls: GraphQLHttpClient POSTs each request as JSON
// ({"query","variables","operationName"}, camelCase names as the Newtonsoft serializer writes them)
// to the endpoint and reads {"data","errors"} back; a non-success HTTP status throws.
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using GraphQL.Client.Serializer.Newtonsoft;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace GraphQL
{
    public class GraphQLRequest
    {
        public string Query { get; set; }
        public object Variables { get; set; }
        public string OperationName { get; set; }
    }

    public class GraphQLError
    {
        public string Message { get; set; }
    }

    public class GraphQLResponse<T>
    {
        public T Data { get; set; }
        public GraphQLError[] Errors { get; set; }
    }
}

namespace GraphQL.Client.Serializer.Newtonsoft
{
    public class NewtonsoftJsonSerializer
    {
        public JsonSerializerSettings JsonSerializerSettings { get; } = new JsonSerializerSettings
        {
            ContractResolver = new CamelCasePropertyNamesContractResolver(),
            MissingMemberHandling = MissingMemberHandling.Ignore
        };
    }
}

namespace GraphQL.Client.Http
{
    public class GraphQLHttpClient
    {
        private readonly string _endPoint;
        private readonly NewtonsoftJsonSerializer _serializer;

        public GraphQLHttpClient(string endPoint, NewtonsoftJsonSerializer serializer)
        {
            _endPoint = endPoint;
            _serializer = serializer;
        }

        public HttpClient HttpClient { get; } = new HttpClient();

        public async Task<GraphQLResponse<TResponse>> SendQueryAsync<TResponse>(GraphQLRequest request)
        {
            var body = JsonConvert.SerializeObject(request, _serializer.JsonSerializerSettings);
            using (var response = await HttpClient.PostAsync(_endPoint, new StringContent(body, Encoding.UTF8, "application/json")).ConfigureAwait(false))
            {
                var content = await response.Content.ReadAsStringAsync().ConfigureAwait(false);
                // A non-success status throws HttpRequestException here, with the status code,
                // reason phrase and response body in its message, before any errors in the body
                // are read; the GraphQL.Client package raises its own GraphQLHttpRequestException
                // instead.
                if (!response.IsSuccessStatusCode)
                    throw new HttpRequestException($"{(int)response.StatusCode} {response.ReasonPhrase}: {content}");
                return JsonConvert.DeserializeObject<GraphQLResponse<TResponse>>(content, _serializer.JsonSerializerSettings);
            }
        }
    }
}
