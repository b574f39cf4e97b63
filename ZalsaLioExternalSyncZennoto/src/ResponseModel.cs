using System.Linq;

namespace ZalsaLio.ExternalSync.Zennoto
{
    /// <summary>
    /// Response from zennoto
    /// </summary>
    public class ResponseModel
    {
        /// <summary>
        /// Sender compares this with "SUCCESS"; any other value, including a missing code, counts
        /// as failure.
        /// </summary>
        public string code { get; set; }
    }
}
