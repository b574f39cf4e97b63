/*
 * Talks to a GraphQL endpoint over HTTP with a bearer token, building each request either as query
 * text with spliced-in values or with variables, and blocking on every async send. The three read
 * methods are lazy iterators that ask for page 1, 2, 3 and so on, 50 items at a time, and stop at
 * the first empty page. No request goes out until the caller enumerates, and each further page is
 * fetched only when the previous one is used up. Cases, Users and every write turn GraphQL errors
 * into a thrown exception whose message joins all error messages. Every call builds its own
 * client, so only the URL, token and logger are shared.
 */
using GraphQL;
using GraphQL.Client.Http;
using GraphQL.Client.Serializer.Newtonsoft;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using ZalsaLio.ExternalSync.Ordrestyring.Api;
using System;
using System.Collections.Generic;
using System.Linq;

namespace ZalsaLio.ExternalSync.Ordrestyring.Api
{
    public class OrdrestyringApi : IOrdrestyringApi
    {
        /// <summary>
        /// Page size for each paged query; a page shorter than this is not taken as the last one,
        /// only an empty page ends the loop.
        /// </summary>
        private const int CaseFetchLimit = 50;
        private const int UserFetchLimit = 50;
        private const int TripFetchLimit = 50;

        private readonly string _apiUrl;
        private readonly string _token;
        private readonly ILogger _logger;

        /// <summary>
        /// Nothing is checked or connected here; the URL and token are first used when a method
        /// builds its client.
        /// </summary>
        public OrdrestyringApi(string apiUrl, string token, ILogger logger)
        {
            this._apiUrl = apiUrl;
            this._token = token;
            this._logger = logger;
        }

        /// <summary>
        /// Because of yield return, the client and first request are created only on the first
        /// MoveNext, and an error on a later page is thrown inside the caller's foreach after
        /// earlier cases were already yielded.
        /// </summary>
        public IEnumerable<CasesResponse.Case> Cases(DateTime fetchFrom)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            // Each method makes a fresh client, so the header is attached once per call and never
            // piles up on a shared instance.
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            var page = 1;
            // Converted to UTC first because UnixTimestamp.Convert subtracts a plain 1970-01-01
            // and ignores Kind; local 12:00 at UTC+1 becomes 11:00 UTC before the seconds are
            // counted.
            var timestamp = UnixTimestamp.Convert(fetchFrom.ToUniversalTime());
            _logger.LogInformation("Get updated workorders from {timestamp}", timestamp);
            while (true)
            {
                // Page, limit and timestamp are spliced into the query text as integers rather
                // than passed as GraphQL variables.
                var query = new GraphQLRequest
                {
                    Query = @"query {
                        cases(pagination: {page: " + page + ", limit: " + CaseFetchLimit + @"}, filters: { updatedAt: { from: " + timestamp + @" }}) {
                        
                            items {
                                id
                                caseNumber
                                description
                                updatedAt
                                status {
                                    id          
                                  }
                            }
                        }
                    }"
                };

                var cases = client.SendQueryAsync<CasesResponse.DataResponse>(query).GetAwaiter().GetResult();

                if (cases.Errors != null && cases.Errors.Any())
                {
                    throw new Exception(string.Join(Environment.NewLine, cases.Errors.Select(x => x.Message)));
                }

                // Example with 120 matching cases: pages 1 and 2 return 50 each, page 3 returns
                // 20, page 4 returns none and ends the loop, so four requests are made.
                if (cases.Data == null || cases.Data.Cases.Items.Any() == false)
                {
                    break;
                }

                foreach (var item in cases.Data.Cases.Items)
                {
                    yield return item;
                }

                page++;
            }
        }

        /// <summary>
        /// Same lazy page loop as Cases, over the users query with each user's nested employee type
        /// and company.
        /// </summary>
        public IEnumerable<User> Users(DateTime fetchFrom)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            var page = 1;
            while (true)
            {
                var query = new GraphQLRequest
                {
                    Query = @"query {
                            users(pagination: {page: " + page + ", limit: " + UserFetchLimit + @"}) {
                            items {
                                  id
                                  active
                                  userName
                                  fullName
                                  email
                                  phoneNumber
                                  mobilePhoneNumber
                                  createdAt
                                  role
                                  employeeType {
                                    id
                                    name
                                  }
                                  company {
                                    agreementNumber
                                    name
                                  }
                                }
                            }
                        }"
                };

                var users = client.SendQueryAsync<UsersResponse>(query).GetAwaiter().GetResult();

                if (users.Errors != null && users.Errors.Any())
                {
                    throw new Exception(string.Join(Environment.NewLine, users.Errors.Select(x => x.Message)));
                }

                if (users.Data == null || users.Data.Users.Items.Any() == false)
                {
                    break;
                }

                foreach (var item in users.Data.Users.Items)
                {
                    yield return item;
                }

                page++;
            }
        }

        /// <summary>
        /// Yields GPS entries whose externalId matches one of the given ids, wrapping each in
        /// OsTrip, with the same lazy paging as the other readers.
        /// </summary>
        public IEnumerable<OsTrip> Trips(IEnumerable<int> melroroIds)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            var page = 1;
            // Ids 1 and 2 give "MELRORO: 1", "MELRORO: 2", each quoted, for the externalIds list.
            var idFilter = string.Join(", ", melroroIds.Select(x => $"\"MELRORO: {x}\""));

            while (true)
            {
                // The startTime range is fixed in the query text; only page, limit and the id list
                // vary between requests.
                var query = new GraphQLRequest
                {
                    Query = @"query {
								gpsEntriesPaginated(pagination: {page: " + page + ", limit: " + TripFetchLimit + @"}, filters:{externalIds: ["+ idFilter + @"], startTime: {from: 1615641200, to: 1919788399}}) {
									items {
										id,
										caseNumber,
										case {
										  id
										},
										tollFee,
										externalId
									}
								}							
							}"
                };

                var trips = client.SendQueryAsync<TripsResponse>(query).GetAwaiter().GetResult();

                if (trips.Data.Entry.Trips.Any() == false)
                {
                    break;
                }

                foreach (var trip in trips.Data.Entry.Trips)
                {
                    yield return new OsTrip(trip);
                }

                page++;
            }
        }

        /// <summary>
        /// Creates all given trips in one createGpsEntries mutation; the array goes in as the
        /// $input variable through the Newtonsoft serializer, so MelroroTrip's serialized property
        /// names must match the fields of CreateGpsEntryInput.
        /// </summary>
        public void ExportGpsTrips(MelroroTrip[] trips)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            var mutation = new GraphQLRequest
            {
                Query = @"mutation ($input: [CreateGpsEntryInput!]!) {
                            createGpsEntries(input: $input)
                        }",
                Variables = new
                {
                    input = trips
                },
            };

            // Any GraphQL error fails the call as a whole; the messages are joined with newlines
            // into one exception.
            var response = client.SendQueryAsync<EmptyResponse>(mutation).GetAwaiter().GetResult();

            if (response.Errors != null && response.Errors.Any())
            {
                throw new Exception(string.Join(Environment.NewLine, response.Errors.Select(x => x.Message)));
            }
        }

        /// <summary>
        /// Sends one updateGpsEntry mutation per trip, in the order given, linking entry OsId to
        /// CaseId. The first error throws and stops the loop, so trips before it stay updated and
        /// later ones are never sent.
        /// </summary>
        public void UpdateGpsTrips(IEnumerable<OsTrip> trips)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            foreach (var trip in trips)
            {

                // int.Parse throws FormatException for a CaseId that is not an integer string,
                // before that trip's request is sent.
                var mutation = new GraphQLRequest
                {
                    Query = @"mutation {
								updateGpsEntry(input: {gpsId: " + trip.OsId + @", caseId: " + int.Parse(trip.CaseId) + @"}) {
									id
								}
							}"
                };

                var response = client.SendQueryAsync<EmptyResponse>(mutation).GetAwaiter().GetResult();

                if (response.Errors != null && response.Errors.Any())
                {
                    throw new Exception(string.Join(Environment.NewLine, response.Errors.Select(x => x.Message)));
                }
            }
        }

        /// <summary>
        /// Stores the hash as the user's credential of type OSVEHICLE through setUserCredentials,
        /// passing id and hash as variables rather than in the query text.
        /// </summary>
        public void ExportUserHash(int id, string hash)
        {
            var client = new GraphQLHttpClient(_apiUrl, new NewtonsoftJsonSerializer());
            client.HttpClient.DefaultRequestHeaders.Add("Authorization", $"Bearer {_token}");

            var query = new GraphQLRequest
            {
                Query = @"mutation ($userId: Int!, $input: CredentialsInput!) {
                              setUserCredentials(userId: $userId, input: $input)
                            }",
                Variables = new
                {
                    userId = id,
                    input = new
                    {
                        hash,
                        type = "OSVEHICLE"
                    }
                },
            };

            var result = client.SendQueryAsync<EmptyResponse>(query).GetAwaiter().GetResult();

            if (result.Errors != null && result.Errors.Any())
            {
                // A dedicated exception type puts the user id in its message and lets a catch
                // block pick out failed hash exports.
                throw new ExportUserHashException(id, result.Errors);
            }
        }
    }

    /// <summary>
    /// The message names the user id followed by every GraphQL error message, one per line; errors
    /// must not be null or the Select call throws.
    /// </summary>
    public class ExportUserHashException : Exception
    {
        public ExportUserHashException(int userId, GraphQLError[] errors) 
            : base($"Unable to export hash for user {userId}. Error(s): {string.Join(Environment.NewLine, errors.Select(x => x.Message))}")
        {

        }
    }
}
