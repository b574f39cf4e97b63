/*
 * Settings a readback provider is built from: the company id, API base URL, client credentials and
 * identity URL.
 */
namespace ZalsaLio.ExternalSync.VismaEEkonomi.Import.ReadbackGuidId;

public interface IReadbackConfig
{
    int CompanyId { get; }
    string BaseUrl { get; }
    string ClientId { get; }
    string ClientSecret { get; }
    string IdentityBaseUrl { get; }
}
