/*
 * Caches access tokens for the whole process, one entry per address and credential set, so callers
 * using the same credentials reuse a token until shortly before it expires. GetToken first reads
 * the entry without locking. On a miss it locks only that entry, checks again and then calls the
 * request delegate, so concurrent callers for one key trigger a single request. Invalidate drops a
 * token that a caller found rejected.
 */
using System;
using System.Collections.Concurrent;
using System.Security.Cryptography;
using System.Text;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    public class MelroroToken
    {
        public string access_token { get; set; }

        public string token_type { get; set; }

        /// <summary>
        /// Lifetime reads this value as seconds.
        /// </summary>
        public long expires_in { get; set; }
    }

    internal static class MelroroTokenStore
    {
        private static readonly ConcurrentDictionary<string, TokenEntry> Entries = new();

        public static MelroroToken GetToken(string key, Func<MelroroToken> requestToken)
        {
            var entry = Entries.GetOrAdd(key, _ => new TokenEntry());
            var token = entry.ValidToken;
            if (token != null) return token;

            lock (entry)
            {
                token = entry.ValidToken;
                if (token != null) return token;

                token = requestToken();
                // A missing or empty access_token throws and leaves the entry empty, so the next
                // call requests a token again.
                if (string.IsNullOrEmpty(token?.access_token))
                    throw new InvalidOperationException("Authentication/token returned no access token.");

                entry.Store(token);
                return token;
            }
        }

        public static void Invalidate(string key, MelroroToken token)
        {
            if (Entries.TryGetValue(key, out var entry)) entry.Invalidate(token);
        }

        public static string CreateKey(string api, string username, string password)
        {
            using var sha = SHA256.Create();
            var bytes = Encoding.UTF8.GetBytes($"{api}\n{username}\n{password}");
            // The key is the uppercase hex SHA-256 of the three values joined by newlines, so the
            // dictionary holds no plain password.
            return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", string.Empty);
        }

        private sealed class TokenEntry
        {
            private CachedToken _cached;

            public MelroroToken ValidToken
            {
                get
                {
                    var cached = System.Threading.Volatile.Read(ref _cached);

                    if (cached == null || cached.ExpiresUtc <= DateTime.UtcNow) return null;
                    return cached.Token;
                }
            }

            public void Store(MelroroToken token)
            {
                System.Threading.Volatile.Write(
                    ref _cached,
                    new CachedToken(token, DateTime.UtcNow + Lifetime(token.expires_in)));
            }

            public void Invalidate(MelroroToken token)
            {
                var cached = System.Threading.Volatile.Read(ref _cached);
                // Clears only this exact token instance, and only if no newer one was stored since
                // the read, so a stale rejection cannot evict a fresh token.
                if (cached != null && ReferenceEquals(cached.Token, token))
                    System.Threading.Interlocked.CompareExchange(ref _cached, null, cached);
            }
        }

        private sealed class CachedToken
        {
            public CachedToken(MelroroToken token, DateTime expiresUtc)
            {
                Token = token;
                ExpiresUtc = expiresUtc;
            }

            public MelroroToken Token { get; }

            public DateTime ExpiresUtc { get; }
        }

        public static TimeSpan Lifetime(long expiresIn)
        {
            // Example: expires_in 3600 gives a margin of 100 and a lifetime of 3500 s, 60 gives a
            // margin of 30 and 30 s, and zero or a negative value gives 0, so that token is never
            // served from the cache.
            var refreshMargin = Math.Min(100, expiresIn / 2);
            var safeLifetime = Math.Max(0, expiresIn - refreshMargin);
            return TimeSpan.FromSeconds(safeLifetime);
        }
    }
}
