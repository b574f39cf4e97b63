/*
 * General company section of a Soliditet record: registration numbers, names, postal and visiting
 * addresses, phone, homepage and region names.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class GeneralData {
        /// <summary>
        /// Typed long rather than int, so registration numbers beyond the int range still fit.
        /// </summary>
        public long countryRegistrationNumber { get; set; }
        public int cfarNumber { get; set; }
        public string conditionCode { get; set; }
        public string companyName { get; set; }
        public string brancheCompanyName { get; set; }
        public string registeredCompanyName { get; set; }
        public string postalAddress { get; set; }
        /// <summary>
        /// Postal codes are parsed as int, so a leading zero does not survive; for example, 0150
        /// becomes 150.
        /// </summary>
        public int postalCode { get; set; }
        public string townName { get; set; }
        public string visitingAddress { get; set; }
        public int visitingAddressPostalCode { get; set; }
        public string visitingAddressTownName { get; set; }
        public string telephoneNumber { get; set; }
        public string homepageUrl { get; set; }
        public string municipalityName { get; set; }
        public object countyName { get; set; }
        public string countryName { get; set; }
        public string headquarterOrBranch { get; set; }
        public string directMarketingBlockCode { get; set; }
    }
}
