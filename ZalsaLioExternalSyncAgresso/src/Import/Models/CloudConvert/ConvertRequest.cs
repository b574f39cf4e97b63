/*
 * Carries the settings of a CloudConvert conversion request. It has no attributes, so Json.NET
 * writes each property under its own lower-case name, and renaming one changes the key sent.
 */
using Newtonsoft.Json;

namespace ZalsaLio.ExternalSync.Agresso.Import.Models.CloudConvert
{
    public class ConvertRequest
    {
        public string apikey { get; set; }
        public string inputformat { get; set; }
        public string outputformat { get; set; }
        public string input { get; set; }

        public string file { get; set; }
        public string filename { get; set; }
        public bool wait { get; set; }
        public bool download { get; set; }
    }
}
