/*
 * Contract for getting an access token from base64 client credentials, with an expiry margin in
 * seconds that defaults to 5.
 */
using ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Models;

namespace ZalsaLio.ExternalSync.VismaEEkonomi.VismaEEkonomiApi.Interfaces;

public interface ITokenManager
{
    string GetAccessToken(string clientAuthBase64, int expireMarginSeconds = 5);
}
