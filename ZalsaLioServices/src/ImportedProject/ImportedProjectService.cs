/*
 * Serves imported projects through IImportedProjectRepository. Import wraps the model in an
 * ImportedProjectDto, so the repository receives truncated strings. GetGuidId wraps the
 * IProjectGuidIdModel in a ProjectGuidIdDto.
 */
using System;
using Ardalis.GuardClauses;
using ZalsaLio.Core.Infrastructure.ImportedProject;
using ZalsaLio.Core.Services.ImportedProject;

namespace ZalsaLio.Services.ImportedProject
{
    public class ImportedProjectService : IImportedProjectService
    {
        private readonly IImportedProjectRepository _repository;

        public ImportedProjectService(IImportedProjectRepository repository)
        {
            _repository = repository;
        }

        /// <summary>
        /// Returns the repository's bool unchanged; this service attaches no meaning of its own to
        /// it.
        /// </summary>
        public bool Import(IImportedProjectModel model)
        {
            return _repository.Import(new ImportedProjectDto(model));
        }

        public void DeleteAll(int companyId)
        {
            _repository.DeleteAll(companyId);
        }

        public Guid? GetGuidId(IProjectGuidIdModel model)
        {
            return _repository.GetGuidId(new ProjectGuidIdDto(model));
        }
    }
}
