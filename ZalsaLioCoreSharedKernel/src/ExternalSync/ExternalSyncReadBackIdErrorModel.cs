/*
 * Built when a read-back strategy throws. Id is taken from the read-back's ExternalSyncId, so the
 * error lands on the external_sync row that the read-back belongs to. Error holds the exception's
 * concatenated messages. Both values are fixed at construction.
 */
using System;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Extensions.Exception.ConcatenateMessages;
using ZalsaLio.Core.Types.__ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    /// <summary>
    /// Stores a failed read-back's exception on its external_sync row.
    /// </summary>
    public class ExternalSyncReadBackIdErrorModel : IExternalSyncErrorModel
    {
        public ExternalSyncReadBackIdErrorModel(ExternalSyncReadBack readBack, Exception exception)
        {
            Id = readBack.ExternalSyncId;
            Error = exception.ConcatenateMessages();
        }

        public int Id { get; }
        public string Error { get; }
    }
}
