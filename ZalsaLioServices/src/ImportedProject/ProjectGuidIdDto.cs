/*
 * Carries the company id and project number that ImportedProjectService.GetGuidId passes to the
 * repository, read from the wrapped model on every access.
 */
using ZalsaLio.Core.Infrastructure.ImportedProject;
using ZalsaLio.Core.Services.ImportedProject;

namespace ZalsaLio.Services.ImportedProject
{
    public class ProjectGuidIdDto : IProjectGuidIdDto
    {
        private readonly IProjectGuidIdModel _model;

        public int CompanyId { get { return _model.CompanyId; } }

        public string ProjectNumber { get { return _model.ProjectNumber; } }

        public ProjectGuidIdDto(IProjectGuidIdModel model)
        {
            _model = model;
        }
    }
}
