namespace Melroro.ApiClient.Client
{
    using System;

    [Serializable]
    public class ValbeTraException : Exception
    {
        public ValbeTraException(ApiError apiError) : base($"Unexpected status: {apiError.StatusCode} ({apiError.Message})") { }
        public ValbeTraException(string exception) : base(exception) { }
    }
}
