/*
 * Wraps any failure from calling the remote API, putting the called URL in the message and keeping
 * the cause as the inner exception.
 */
using System;

namespace ZalsaLio.ExternalSync.Estatelogs.EstatelogsApi
{
    public class EstatelogsException : Exception
    {
        public EstatelogsException(string url, Exception inner) : base($"Invoking estatelogs at {url} resulted in an exception", inner)
        {

        }
    }
}
