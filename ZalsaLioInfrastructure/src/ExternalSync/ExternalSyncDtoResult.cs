/*
 * A plain data carrier for IExternalSyncDtoResult with no logic of its own, so each value is only
 * what a caller or mapper assigns.
 */
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Types.Enums;
using System;

namespace ZalsaLio.Infrastructure.ExternalSync
{
    public class ExternalSyncDtoResult : IExternalSyncDtoResult
    {
        /// <summary>
        /// Id and ObjectType are not nullable, so an unset instance holds 0 and the zero value of
        /// ExternalSyncObjectType.
        /// </summary>
        public int Id { get; set; }
        /// <summary>
        /// Nullable members stay null until assigned.
        /// </summary>
        public int? CompanyId { get; set; }
        public string Data { get; set; }
        public ExternalSyncObjectType ObjectType { get; set; }
        public int? Task { get; set; }
        public DateTime? Created { get; set; }
        public string Updateid { get; set; }
        public int? Salesman { get; set; }
        public string WritebackId { get; set; }
        public int? NoRetry { get; set; }
        public int? ExternalSyncConfig { get; set; }
        public int? Attempts { get; set; }
        public string Error { get; set; }
        public DateTime? Executed { get; set; }
        public DateTime? Completed { get; set; }
        public string DebugData { get; set; }
        public int? Readback { get; set; }
        public Guid? GuidId { get; set; }
    }
}
