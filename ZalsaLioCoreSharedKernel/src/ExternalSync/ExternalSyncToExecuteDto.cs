/*
 * Adapter that presents an external sync model as the repository's query DTO. Both properties read
 * through to the wrapped model on every access, so later changes to the model show up here.
 */
using System.Collections.Generic;
using ZalsaLio.Core.Infrastructure.ExternalSync;
using ZalsaLio.Core.Services.ExternalSync;
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ExternalSync
{
    public class ExternalSyncToExecuteDto : IExternalSyncToExecuteDto
    {
        private readonly IExternalSyncModel _model;
        public int CompanyId => _model.CompanyId;
        public IEnumerable<ExternalSyncObjectType> ExternalSyncObjectTypes => _model.ExternalSyncObjectTypes;

        public ExternalSyncToExecuteDto(IExternalSyncModel model)
        {
            this._model = model;
        }
    }
}
