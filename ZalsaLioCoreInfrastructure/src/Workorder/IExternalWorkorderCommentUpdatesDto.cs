namespace ZalsaLio.Core.Infrastructure.Workorder
{
    /// <summary>
    /// Fetch latest comments made to a workorder.
    /// </summary>
    public interface IExternalWorkorderCommentUpdatesDto
    {
        /// <summary>
        /// FetchFrom is nullable here, unlike the time report request, so callers may omit it.
        /// </summary>
        int CompanyId { get; }
        string ExternalSystem { get; }
        /// <summary>
        /// Set Last fetched date
        /// </summary>
        /// <example>2019-05-16</example>
        System.DateTime? FetchFrom { get; }
    }
}
