/*
 * Exception whose AddData returns itself, so several Data entries chain onto one throw.
 */
using System;

namespace ZalsaLio.ExternalSync.MicrosoftEntra.Api
{
    public class ApiException : Exception
    {
        public ApiException(string message, Exception innerException) : base(message, innerException)
        {
        }

        /// <summary>
        /// Data.Add throws on a repeated key.
        /// </summary>
        public ApiException AddData(string key, object value)
        {
            Data.Add(key, value);
            return this;
        }
    }
}
