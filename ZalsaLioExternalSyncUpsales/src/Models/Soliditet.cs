/*
 * Groups the general, profile, people and financial data sections of one company record.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Soliditet {
        public GeneralData generalData { get; set; }
        public ProfileData profileData { get; set; }
        public PeopleData peopleData { get; set; }
        public FinancialData financialData { get; set; }
    }
}
