using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    /// <summary>
    /// Fetch latest workorder updates from a given date where workorders have a certain status or doesn't have a certain status.
    /// </summary>
    public interface IGetExternalWorkordersByStatusesDto
    {
        int CompanyId { get; }
        string ExternalSystem { get; }
        /// <summary>
        /// Set latest fetched date
        /// </summary>
        /// <example>2019-05-16</example>
        System.DateTime? FetchFrom { get; }
        /// <summary>
        /// A status can appear in both arrays; this contract sets no precedence between include and
        /// exclude.
        /// </summary>
        WorkorderStatus[] IncludeStatus { get; }
        WorkorderStatus[] ExcludeStatus { get; }
    }
}
