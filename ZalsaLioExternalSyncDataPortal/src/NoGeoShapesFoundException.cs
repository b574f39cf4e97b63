/*
 * Signals that no geo shapes were found, with the usual constructors for a message, an inner
 * exception and serialization.
 */
using System;
using System.Runtime.Serialization;

namespace ZalsaLio.ExternalSync.DataPortal
{
    [Serializable]
    public class NoGeoShapesFoundException : Exception
    {
        public NoGeoShapesFoundException() { }

        public NoGeoShapesFoundException(string message)
            : base(message) { }

        public NoGeoShapesFoundException(string message, Exception inner)
            : base(message, inner) { }

        /// <summary>
        /// Binary serialization uses this to rebuild the exception from SerializationInfo.
        /// </summary>
        protected NoGeoShapesFoundException(
            SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }
}
