/*
 * Logs users into the Hantverksdata authentication service and caches each successful
 * AuthenticatedUser in a static dictionary shared by every instance in the process, with an expiry
 * one calendar month after local now. Authenticate serves a cached, unexpired entry keyed by login
 * name; otherwise it posts the credentials. ChangeSubdivision posts a new company and subdivision
 * context with the user's current token and caches the reply under User.userId. Only replies whose
 * Status is exactly Success are cached, and every failure is rethrown as a plain Exception that
 * keeps the original message.
 */
using System;
using System.Collections.Generic;
using System.Text.Json;
using ZalsaLio.ExternalSync.Hantverksdata.Imports.Workorder;
using Melroro.Tools.RestApi;
using Melroro.Tools.RestApi.AuthorizationTypes;
using Melroro.Tools.RestApi.Exceptions;
using Melroro.Tools.RestApi.RequestTypes;
using Melroro.Tools.RestApi.RestAPICallers;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
    public class HantverksdataAuthApi : RestApiCaller
    {
        private static readonly Dictionary<string, TokenWrapper> _tokens = new Dictionary<string, TokenWrapper>();

        public HantverksdataAuthApi(string baseUrl) : base(baseUrl)
        {

        }

        public AuthenticatedUser Authenticate(string userName, string password)
        {
            // Null or empty credentials short-circuit to a blank AuthenticatedUser whose Status
            // and Token are null, and no request is sent.
            if (string.IsNullOrEmpty(userName) || string.IsNullOrEmpty(password))
            {
                return new AuthenticatedUser();
            }

            if (_tokens.TryGetValue(userName, out var tokenWrapper))
            {
                if (tokenWrapper.ExpiresAt > global::System.DateTime.Now)
                {
                    return tokenWrapper.TokenManager;
                }
                // Dropping the stale entry first keeps the later Add from throwing on a duplicate
                // key.
                _tokens.Remove(userName);
            }
            try
            {
                var authenticatedUser = PostData<AuthenticatedUser>(
                    new PostObjectRequest("/api/Authentication/authenticateuser", new EmptyAuthorization(), new AuthenticateUser()
                    {
                        Password = password,
                        UserName = userName

                    }));

                // The comparison is case-sensitive. A non-success reply is returned uncached, so
                // the next call tries the service again. A null Status throws here and is
                // rewrapped below.
                if (!authenticatedUser.Status.Equals("Success"))
                {
                    return authenticatedUser;
                }

                // AddMonths clips to the target month's last day, so an entry made on the 31st
                // before a 30-day month expires on the 30th.
                var expiresAt = global::System.DateTime.Now.AddMonths(1);
                _tokens.Add(userName, new TokenWrapper(expiresAt, authenticatedUser));
                return authenticatedUser;
            }
            catch (RequestException exception)
            {
                throw new global::System.Exception(exception.Message, exception);
            }
            catch (global::System.Exception exception)
            {
                throw new global::System.Exception(exception.Message, exception);

            }
        }

        /// <summary>
        /// Needs a user that holds a Token and a User from an earlier Authenticate. The company id
        /// comes from that user, and only the subdivision changes.
        /// </summary>
        public AuthenticatedUser ChangeSubdivision(AuthenticatedUser authenticatedUser, int subdivisionId)
        {
            try
            {

                var authorization = new HeaderAuthorization("Bearer", authenticatedUser.Token);
                var authContext = new ChangeContext()
                {
                    AuthContext = new AuthContext()
                    {
                        CompanyId = authenticatedUser.User.companyId,
                        SubdivisionId = subdivisionId
                    }
                };

                var user = PostData<AuthenticatedUser>(new PostObjectRequest("/api/Authentication/changecontext", authorization, authContext));

                if (!user.Status.Equals("Success"))
                {
                    return user;
                }

                var expiresAt = global::System.DateTime.Now.AddMonths(1);
                // Removing before adding replaces any existing entry for this key. Remove on an
                // absent key does nothing.
                _tokens.Remove(authenticatedUser.User.userId);
                _tokens.Add(authenticatedUser.User.userId, new TokenWrapper(expiresAt, user));
                return user;
            }
            catch (RequestException exception)
            {
                throw new global::System.Exception(exception.Message, exception);
            }
            catch (global::System.Exception exception)
            {
                throw new global::System.Exception(exception.Message, exception);

            }
        }

    }
}
