/*
 * Wraps Zendesk call failures. Callers attach request and response details through Data.
 */
using System;

namespace ZalsaLio.ExternalSync.Zendesk.Export.Project.ZendeskApi
{
    class ZendeskException : Exception
    {
        public ZendeskException(string message, Exception inner) : base(message, inner)
        {
        }
    }
}
