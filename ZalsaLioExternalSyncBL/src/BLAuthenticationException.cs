/*
 * BLRepository throws this exception when connecting, listing clients or matching the public key
 * fails. Its three constructors only forward to Exception.
 */
using System;

namespace ZalsaLio.ExternalSync.BL
{
    public class BLAuthenticationException : Exception
    {
        public BLAuthenticationException()
        {
        }

        public BLAuthenticationException(string message)
        : base(message)
        {
        }

        public BLAuthenticationException(string message, Exception innerException)
        : base(message, innerException)
        {
        }

    }
}
