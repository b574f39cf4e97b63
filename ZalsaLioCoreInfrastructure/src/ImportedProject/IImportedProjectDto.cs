using System;

namespace ZalsaLio.Core.Infrastructure.ImportedProject
{
    /// <summary>
    /// Defines the properties and methods to import a Project
    /// </summary>
    public interface IImportedProjectDto
    {
        /// <summary>
        /// Project CodeOfProject
        /// </summary>
        string CodeOfProject { get; }

        /// <summary>
        /// Project CompanyId
        /// </summary>
        Nullable<int> Company { get; }

        /// <summary>
        /// Project Name
        /// </summary>
        string Name { get; }


        /// <summary>
        /// Project dateOfBeginning
        /// </summary>
        string DateOfBeginning { get; }

        /// <summary>
        /// Project DateOfEnd
        /// </summary>
        string DateOfEnd { get; }

        /// <summary>
        /// Project DateOfClosure
        /// </summary>
        string DateOfClosure { get; }

        /// <summary>
        /// Project ResponsibleOfProject
        /// </summary>
        string ResponsibleOfProject { get; }

        /// <summary>
        /// Project CustomerNumber
        /// </summary>
        string CustomerNumber { get; }

        /// <summary>
        /// Project CustomerName
        /// </summary>
        string CustomerName { get; }

        /// <summary>
        /// Project OurOrderNumber
        /// </summary>
        string OurOrderNumber { get; }

        /// <summary>
        /// Project CustomerOrderNumber
        /// </summary>
        string CustomerOrderNumber { get; }

        /// <summary>
        /// Project CustomerReferenceName
        /// </summary>
        string CustomerReferenceName { get; }

        /// <summary>
        /// Project Telephone
        /// </summary>
        string Telephone { get; }

        /// <summary>
        /// Project Fax
        /// </summary>
        string Fax { get; }

        /// <summary>
        /// Project NoteAboutWorkplace
        /// </summary>
        string NoteAboutWorkplace { get; }

        /// <summary>
        /// Project NoteAboutWorkplace2
        /// </summary>
        string NoteAboutWorkplace2 { get; }

        /// <summary>
        /// Project Note1
        /// </summary>
        string Note1 { get; }

        /// <summary>
        /// Project Note2
        /// </summary>
        string Note2 { get; }

        /// <summary>
        /// Project Note3
        /// </summary>
        string Note3 { get; }

        /// <summary>
        /// Project Note4
        /// </summary>
        string Note4 { get; }

        /// <summary>
        /// Project ChartOfAccountsType
        /// </summary>
        string ChartOfAccountsType { get; }

        /// <summary>
        /// Project Closed
        /// </summary>
        Nullable<int> Closed { get; }

        /// <summary>
        /// Project GuidId
        /// </summary>
        Guid GuidId { get; }

        /// <summary>
        /// Project NoDelete
        /// </summary>
        Nullable<int> NoDelete { get; }
    }
}
