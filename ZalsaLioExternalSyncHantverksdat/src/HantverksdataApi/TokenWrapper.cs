/*
 * Cache entry that pairs an AuthenticatedUser with the local time after which HantverksdataAuthApi
 * stops serving it.
 */
using System;

namespace ZalsaLio.ExternalSync.Hantverksdata.HantverksdataApi
{
	public class TokenWrapper
	{
		public TokenWrapper(DateTime expiresAt, AuthenticatedUser tokenManager)
		{
			ExpiresAt = expiresAt;
			TokenManager = tokenManager;
		}

		public DateTime ExpiresAt { get; set; }
		public AuthenticatedUser TokenManager { get; set; }
	}
}
