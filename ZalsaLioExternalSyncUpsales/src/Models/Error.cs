/*
 * Error block of a response envelope: a key, two numeric codes and message text.
 */
namespace ZalsaLio.ExternalSync.Upsales.Models {
    public class Error {
        public string key { get; set; }
        public int code { get; set; }
        public int errorCode { get; set; }
        public string msg { get; set; }
    }
}
