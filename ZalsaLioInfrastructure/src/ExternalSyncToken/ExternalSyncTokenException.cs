/*
 * Exception raised by the token repository when the stored authentication token for a company and
 * external system cannot be resolved.
 */
using System;

namespace ZalsaLio.Infrastructure.ExternalSyncToken
{
    public class ExternalSyncTokenException : Exception
    {
        public ExternalSyncTokenException()
        {
        }

        public ExternalSyncTokenException(string message) : base(message)
        {
        }

        public ExternalSyncTokenException(string message, Exception innerException) : base(message, innerException)
        {
        }
    }
}
