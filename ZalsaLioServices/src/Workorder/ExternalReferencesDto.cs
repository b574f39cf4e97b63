/*
 * Carries a company id and an external system name from an IExternalReferencesModel into the
 * IExternalReferencesDto shape, reading both from the model whenever they are accessed.
 */
using ZalsaLio.Core.Infrastructure.Workorder;
using ZalsaLio.Core.Services.Workorder;

namespace ZalsaLio.Services.Workorder
{
    public class ExternalReferencesDto : IExternalReferencesDto
    {
        private readonly IExternalReferencesModel _model;

        public int CompanyId => _model.CompanyId;
        public string ExternalSystem => _model.ExternalSystem;

        public ExternalReferencesDto(IExternalReferencesModel model)
        {
            _model = model;
        }
    }
}
