using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Project
{
    /// <summary>
    /// Defines the methods and properties of the ProjectRepository.
    /// </summary>
    public interface IProjectRepository
    {
        /// <summary>
        /// List an Imported Project
        /// </summary>
        /// <returns></returns>
        IEnumerable<IProjectDtoResult> List(IProjectQueryDto dto);

        /// <summary>
        /// GetProject0
        /// </summary>
        /// <param name="project1"></param>
        /// <param name="project2"></param>
        /// <returns></returns>
        int GetProject0(int project1, int project2);

        /// <summary>
        /// GetProject1
        /// </summary>
        /// <param name="project2"></param>
        /// <returns></returns>
        int GetProject1(int project2);
        /// <summary>
        /// CheckIfProjectExists
        /// </summary>
        /// <param name="strprojectNo"></param>
        /// <param name="company"></param>
        /// <returns></returns>
        bool CheckIfProjectExists(string strprojectNo, int company);

        /// <summary>
        /// AddSyncPost
        /// </summary>
        void AddSyncPost(IAddSyncPostDto dto);
    }
}
