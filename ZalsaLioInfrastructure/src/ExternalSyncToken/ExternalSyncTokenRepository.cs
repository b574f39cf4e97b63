/*
 * Stores and loads one JSON-serialised authentication token per company and external system name
 * in the external_sync_token table. GetToken deserialises the stored data into the caller's type
 * and computes an expiry from the last modification time plus a lifetime that the caller derives
 * from the token. AddToken inserts or overwrites the row for that company and system, stamping the
 * modification time that later expiry calculations start from.
 */
using Newtonsoft.Json;
using ZalsaLio.Core.Infrastructure.ExternalSyncToken;
using ZalsaLio.Core.SharedKernel.Configuration;
using ZalsaLio.EntityFramework;
using System;
using System.Linq;
using TimeSpan = System.TimeSpan;

namespace ZalsaLio.Infrastructure.ExternalSyncToken
{
    public class ExternalSyncTokenRepository : ITokenRepository
    {
        private readonly ISystemOptions _systemOptions;
        public ExternalSyncTokenRepository(ISystemOptions systemOptions) => _systemOptions = systemOptions;

        public ITokenDtoResult<TToken> GetToken<TToken>(IGetTokenDto dto)
        {
            // A lifetime of TimeSpan.MaxValue makes the expiry DateTime.MaxValue, so the token
            // never expires.
            return GetToken<TToken>(dto, token => TimeSpan.MaxValue);
        }

            /// <exception cref="ExternalSyncTokenException">Thrown when either no authentication token or more than one authentication token was found.</exception>
            public ITokenDtoResult<TToken> GetToken<TToken>(IGetTokenDto dto, Func<TToken, TimeSpan> getLifetime)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            external_sync_token token;
            try
            {
                // SingleOrDefault throws InvalidOperationException when two or more rows match,
                // which is wrapped below.
                token = context.external_sync_token.SingleOrDefault(t =>
                        t.int_company == dto.CompanyId && t.str_name == dto.ExternalSystem);               
            }
            catch (InvalidOperationException e)
            {
                throw new ExternalSyncTokenException($"More than one authentication token found.", e);
            }            

            if (token == null)
            {
                throw new ExternalSyncTokenException($"No authentication token found.");
            }

            var tokenData = JsonConvert.DeserializeObject<TToken>(token.str_data);

            // A missing modification time falls back to DateTime.MinValue, so any finite lifetime
            // gives an expiry just after that value, already in the past.
            var lastModified = token.time_modified ?? default;

            var tokenLifetime = getLifetime(tokenData);
            // MaxValue is handled separately because adding it to a date would overflow. For
            // example, if the token was modified at 10:00 and the lifetime is 30 minutes, it
            // expires at 10:30.
            var expires = tokenLifetime == TimeSpan.MaxValue ? DateTime.MaxValue : lastModified.Add(tokenLifetime);

            return new TokenDtoResult<TToken>(tokenData, expires);
        }

        public void AddToken(ITokenDto dto)
        {
            using var context = Entities.ConnectToSqlServer(_systemOptions.DatabaseConnectionString);
            var now = DateTime.Now;

            // FirstOrDefault does not fail on duplicate rows; it simply updates the first row that
            // matches.
            var existingToken = context.external_sync_token.FirstOrDefault(t => t.int_company == dto.CompanyId && t.str_name == dto.ExternalSystem);
            if (existingToken == null)
            {
                existingToken = new external_sync_token
                {
                    int_company = dto.CompanyId,
                    str_name = dto.ExternalSystem,
                    time_created = now
                };
            }

            existingToken.str_data = dto.Token;
            existingToken.time_modified = now;

            // An id of 0 means the entity was just created and never saved, so it is inserted. Any
            // other id updates the existing row.
            context.Entry(existingToken).State = existingToken.id == 0 ? System.Data.Entity.EntityState.Added :
                System.Data.Entity.EntityState.Modified;
            context.SaveChanges();
        }
    }
}
