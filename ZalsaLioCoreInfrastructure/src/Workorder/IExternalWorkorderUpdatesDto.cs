namespace ZalsaLio.Core.Infrastructure.Workorder
{
    /// <summary>
    /// Fetch latest workorder updates from a given date.
    /// </summary>
    public interface IExternalWorkorderUpdatesDto
    {
        /// <summary>
        /// Same shape as the comment request; FetchFrom may be null.
        /// </summary>
        int CompanyId { get; }
        string ExternalSystem { get; }
        /// <summary>
        /// Set latest fetched date
        /// </summary>
        /// <example>2019-05-16</example>
        System.DateTime? FetchFrom { get; }
    }
}
