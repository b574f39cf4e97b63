using System;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    /// <summary>
    /// Fetch latest timereports for a workorder;
    /// </summary>
    public interface IExternalWorkorderNewTimeReportsDto
    {        
        /// <summary>
        /// Unlike the other fetch requests, this has no CompanyId and FetchFrom is required.
        /// </summary>
        string ExternalSystem { get; }
        /// <summary>
        /// Set Last fetched date
        /// </summary>
        /// <example>2019-05-16</example>
        DateTime FetchFrom { get; }
    }
}
