/*
 * Holds two integer counters, clicks and impressions, deserialized from API JSON.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Ads {
        public int clicks { get; set; }
        public int impressions { get; set; }
    }
}
