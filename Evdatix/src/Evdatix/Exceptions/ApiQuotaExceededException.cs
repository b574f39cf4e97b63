/*
 * Thrown by `CalculateEvdatix` when the service answers with the "Quota Exceeded" reason phrase,
 * letting callers handle that case separately.
 */
using System;
using System.Net.Http;
 
namespace Evdatix.Exceptions
{
    public class ApiQuotaExceededException : Exception
    {
        public ApiQuotaExceededException(string message) : base(message) { }
    }
}
