/*
 * Adapts the service-layer row models to the DTO interfaces of the infrastructure layer. Each
 * property reads the wrapped model when it is accessed, so a DTO shows the model's current values.
 */
using System;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    internal class ExternalSyncExecutedDto : IExternalSyncExecutedDto
    {
        private readonly IExternalSyncExecutedModel _model;
        public ExternalSyncExecutedDto(IExternalSyncExecutedModel model) => _model = model;
        public int Id => _model.Id;
    }

    /// <summary>
    /// Carries the export result of a completed row. When the model was built without a result,
    /// every field but Id reads null.
    /// </summary>
    internal class ExternalSyncCompletedDto : IExternalSyncCompletedDto
    {
        private readonly IExternalSyncCompletedModel _model;
        public ExternalSyncCompletedDto(IExternalSyncCompletedModel model) => _model = model;
        public int Id => _model.Id;
        public string DebugData => _model.DebugData;
        public int? ReadBackId => _model.ReadBackId;
        public Guid? GuidId => _model.GuidId;
        public string UpdateId => _model.UpdateId;
    }

    internal class ExternalSyncErrorDto : IExternalSyncErrorDto
    {
        private readonly IExternalSyncErrorModel _model;
        public ExternalSyncErrorDto(IExternalSyncErrorModel model) => _model = model;
        public int Id => _model.Id;
        public string Error => _model.Error;
    }
}
