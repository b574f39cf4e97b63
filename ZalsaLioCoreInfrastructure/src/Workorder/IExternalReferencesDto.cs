/*
 * Pairs a company id with an external system name.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder;

public interface IExternalReferencesDto
{
    int CompanyId { get; }
    string ExternalSystem { get; }
}
