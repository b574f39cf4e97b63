/*
 * Mutable settings bag holding system identity, the database connection string, log endpoint
 * settings, API addresses and nested project segment options. SystemSalesmanId is nullable, so
 * "not set" can be told apart from zero. ProjectSegmentsOptions stays null until it is assigned.
 */
namespace ZalsaLio.Core.SharedKernel.Configuration
{
    public class SystemOptions : ISystemOptions
    {
        public string DatabaseConnectionString { get; set; }
        public string SystemId { get; set; }
        public string SystemName { get; set; }
        public string SystemMail { get; set; }
        public string SystemBaseUrl { get; set; }
        public string SystemHash { get; set; }
        public string SeqApiKey { get; set; }
        public string SeqApiUrl { get; set; }
        public int Group { get; set; }
        public ProjectSegmentsOptions ProjectSegmentsOptions { get; set; }
        public int? SystemSalesmanId { get; set; }
        public string ApiAdmin { get; set; }
        public string ApiCentral { get; set; }
    }
}
