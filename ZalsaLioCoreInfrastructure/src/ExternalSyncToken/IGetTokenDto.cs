/*
 * Keys a token lookup by company id and external system name.
 */
namespace ZalsaLio.Core.Infrastructure.ExternalSyncToken
{
    public interface IGetTokenDto
    {
        int CompanyId { get; }
        string ExternalSystem { get; }
    }
}
