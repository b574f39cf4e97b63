/*
 * Raised by TelvaVioWebApi when a TelvaVio call reports an error; it only forwards the standard
 * Exception constructors.
 */
using System;

namespace ZalsaLio.ExternalSync.TelvaVio.TelvaVioApi
{
    public class TelvaVioApiException : Exception
    {
        public TelvaVioApiException()
        {
        }

        public TelvaVioApiException(string message) : base(message)
        {
        }

        public TelvaVioApiException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
