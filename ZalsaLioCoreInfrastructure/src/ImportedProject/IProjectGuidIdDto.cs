namespace ZalsaLio.Core.Infrastructure.ImportedProject
{
    /// <summary>
    /// Defines the needed properties to getID of the project
    /// </summary>
    public interface IProjectGuidIdDto
    {
        /// <summary>
        /// Project CompanyId
        /// </summary>
        int CompanyId { get; }

        /// <summary>
        /// Project Number
        /// </summary>
        string ProjectNumber { get; }
    }
}
