/*
 * Builds an IBLRepository from a client id, a client secret and a public key.
 */
namespace ZalsaLio.ExternalSync.BL
{
    public interface IBLRepositoryFactory
    {
        IBLRepository Create(string clientId, string clientSecret, string publicKey);
    }
}
