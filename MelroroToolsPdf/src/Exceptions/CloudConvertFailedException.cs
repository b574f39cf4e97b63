using System;

namespace Melroro.Tools.Pdf.Exceptions
{
    /// <summary>
    /// A conversion CloudConvert refused or failed. RequestData describes the request (file name
    /// and formats, never the key or the file).
    /// </summary>
    public class CloudConvertFailedException : Exception
    {
        public string RequestData { get; }

        public CloudConvertFailedException(string message, string requestData, Exception innerException = null) : base(message, innerException)
        {
            RequestData = requestData;
        }
    }
}
