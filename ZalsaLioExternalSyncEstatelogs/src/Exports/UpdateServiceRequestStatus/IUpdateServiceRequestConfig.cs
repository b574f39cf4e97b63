/*
 * Read-only settings an export sync needs to reach the remote API and choose what to fetch;
 * UpdateServiceRequestConfig derives each one from stored sync parameters.
 */
#nullable enable

using System;

namespace ZalsaLio.ExternalSync.Estatelogs.Exports.UpdateServiceRequestStatus
{
    public interface IUpdateServiceRequestConfig
    {
        public string BaseUrl { get; }
        public string Token { get; }
        public int Company { get; }
        public DateTime? FetchFrom { get; }
        public bool UpdateTime { get; }
        public int? ArticleCategory { get; }
        public string ExternalSystem { get; }
    }
}
