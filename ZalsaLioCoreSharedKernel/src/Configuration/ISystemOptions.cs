/*
 * Settings contract in which every property has a setter except ApiAdmin and ApiCentral, which are
 * get-only. SystemSalesmanId is nullable, so having no value is legal, while Group is a plain int.
 */
namespace ZalsaLio.Core.SharedKernel.Configuration
{
    public interface ISystemOptions
    {
        string DatabaseConnectionString { get; set; }
        string SystemId { get; set; }
        string SystemName { get; set; }
        string SystemMail { get; set; }
        string SystemBaseUrl { get; set; }
        string SystemHash { get; set; }
        string SeqApiKey { get; set; }
        string SeqApiUrl { get; set; }
        int Group { get; set; }
        ProjectSegmentsOptions ProjectSegmentsOptions { get; set; }
        int? SystemSalesmanId { get; set; }
        string ApiAdmin { get; }
        string ApiCentral { get; }
    }
}
