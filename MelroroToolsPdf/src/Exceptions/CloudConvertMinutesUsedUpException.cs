using System;

namespace Melroro.Tools.Pdf.Exceptions
{
    /// <summary>
    /// CloudConvert answered 402 Payment Required: no conversions are left on the account.
    /// </summary>
    public class CloudConvertMinutesUsedUpException : Exception
    {
        public CloudConvertMinutesUsedUpException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
