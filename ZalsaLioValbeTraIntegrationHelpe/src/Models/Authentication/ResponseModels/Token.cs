namespace ZalsaLio.ValbeTra.Models.Authentication.ResponseModels
{
    /// <summary>
    /// Reply of POST Authentication/token; expires_in is in seconds.
    /// </summary>
    public class Token
    {
        public string token_type { get; set; }
        public string access_token { get; set; }
        public long expires_in { get; set; }
    }
}
