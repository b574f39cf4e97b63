/*
 * Exception with a message and an optional inner exception, which defaults to null, so a caught
 * cause can be wrapped and kept.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Exceptions
{
    public class NotFoundException : Exception
    {
        public NotFoundException(string message, Exception innerException = null) : base(message, innerException)
        {
        }
    }
}
