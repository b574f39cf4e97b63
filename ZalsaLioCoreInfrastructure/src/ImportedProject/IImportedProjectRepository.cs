using System;

namespace ZalsaLio.Core.Infrastructure.ImportedProject
{
    /// <summary>
    /// Defines the properties and methods of the IImportedProjectRepository.
    /// </summary>
    public interface IImportedProjectRepository
    {

        /// <summary>
        /// Imports an ImportedProject
        /// </summary>
        /// <param name="dto"></param>
        bool Import(IImportedProjectDto dto);

        /// <summary>
        /// Delete the ImportedProject based on the company Id
        /// </summary>
        /// <param name="companyId"></param>
        void DeleteAll(int companyId);

        /// <summary>
        /// Guid of the Project
        /// </summary>
        /// <param name="dto"></param>
        /// <returns></returns>
        Guid? GetGuidId(IProjectGuidIdDto dto);
    }
}
