using System;

namespace ZalsaLio.Core.Infrastructure.Project
{
    /// <summary>
    /// Defines the methods and properties of the AddSyncPost.
    /// </summary>
    public interface IAddSyncPostDto
    {
        /// <summary>
        /// AddSyncPost Update Id
        /// </summary>
        string UpdateId { get; }

        /// <summary>
        /// AddSyncPost SalesmanId
        /// </summary>
        int? SalesmanId { get; }

        /// <summary>
        /// AddSyncPost NoRetry
        /// </summary>
        int? NoRetry { get; }

        /// <summary>
        /// Date when the syncpost was executed.
        /// </summary>
        DateTime? Executed { get; }

        /// <summary>
        /// Attempts
        /// </summary>
        int? Attempts { get; }

        /// <summary>
        /// DebugData
        /// </summary>
        string DebugData { get; }

        /// <summary>
        /// ProjectId
        /// </summary>
        int ProjectId { get; }

        /// <summary>
        /// Date when the syncpost was completed.
        /// </summary>
        DateTime? Completed { get; }

        /// <summary>
        /// Error
        /// </summary>
        string Error { get; }
    }
}
