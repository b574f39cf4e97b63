/*
 * Status block of a SyrerioDbAccess reply: friendly text, extra detail and count.
 */
namespace ZalsaLio.ExternalSync.FastAPI.SyrerioDbAccess.Models
{
    public class Message
    {
        public string friendlymessage { get; set; }    
        public string moreinfo { get; set; }    
        public int count { get; set; }    
    }
}
