/*
 * Client credentials sent as headers when requesting an access token.
 */
namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public interface ICatalystOneApiAuthentication 
    {
        string ClientId { get; }
        string ClientSecret { get; }

    }
}
