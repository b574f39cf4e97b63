/*
 * Read-only adapter that presents an add-resource-access model to the repository as a DTO. Each
 * property reads through to the wrapped model when accessed, so nothing is copied at construction.
 */
using ZalsaLio.Core.Infrastructure.Access;
using ZalsaLio.Core.Services.Access;

namespace ZalsaLio.Services.Access
{
    public class AddResourceAccessDto : IResourceAccessDto
    {
        private readonly IAddResourceAccessModel _model;

        public AddResourceAccessDto(IAddResourceAccessModel model)
        {
            _model = model;
        }

        public int? SalesmanId => _model.SalesmanId;
        public string PropertyName => _model.PropertyName;
        public int? Resource => _model.Resource;
    }
}
