/*
 * Creates a new BLRepository on each call, so every repository keeps its own cached session. The
 * export factories call it each time they create a provider.
 */
namespace ZalsaLio.ExternalSync.BL
{
	public interface IBLRepositoryFactory
	{
		IBLRepository Create(string clientId, string clientSecret, string publicKey);
	}

	public class BLRepositoryFactory : IBLRepositoryFactory
    {
        public IBLRepository Create(string clientId, string clientSecret, string publicKey)
		{
			return new BLRepository(clientId,clientSecret, publicKey);
		}
	}
}
