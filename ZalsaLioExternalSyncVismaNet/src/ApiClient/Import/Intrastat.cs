namespace ZalsaLio.ExternalSync.VismaNet.ApiClient.Import { 
    /// <summary>
    /// Holds Intrastat data as three strings: cN8, countryOfOrigin and supplementaryMeasureUnit.
    /// </summary>
    public class Intrastat {
        public string cN8 { get; set; }
        public string countryOfOrigin { get; set; }
        public string supplementaryMeasureUnit { get; set; }
    }
}
