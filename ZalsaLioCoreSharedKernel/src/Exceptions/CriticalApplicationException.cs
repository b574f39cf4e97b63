/*
 * Exception marked serializable that carries only a message. It takes no inner exception and no
 * extra data.
 */
using System;

namespace ZalsaLio.Core.SharedKernel.Exceptions
{
    [Serializable]
    public class CriticalApplicationException : Exception
    {
        public CriticalApplicationException(string message) : base(message)
        {
            
        }
    }
}
