/*
 * People section of a Soliditet record. For each of eight areas (top manager, financial, sales,
 * production, human resource, purchase, IT, marketing) it holds a decision maker's name and title,
 * all as strings.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class PeopleData {
        public string decisionMakerTopManagerName { get; set; }
        public string decisionMakerTopManagerTitle { get; set; }
        public string decisionMakerFinancialName { get; set; }
        public string decisionMakerFinancialTitle { get; set; }
        public string decisionMakerSalesName { get; set; }
        public string decisionMakerSalesTitle { get; set; }
        public string decisionMakerProductionName { get; set; }
        public string decisionMakerProductionTitle { get; set; }
        public string decisionMakerHumanResourceName { get; set; }
        public string decisionMakerHumanResourceTitle { get; set; }
        public string decisionMakerPurchaseName { get; set; }
        public string decisionMakerPurchaseTitle { get; set; }
        public string decisionMakerItName { get; set; }
        public string decisionMakerItTitle { get; set; }
        public string decisionMakerMarketingName { get; set; }
        public string decisionMakerMarketingTitle { get; set; }
    }
}
