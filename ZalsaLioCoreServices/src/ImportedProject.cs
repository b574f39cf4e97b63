/*
 * Declares project import: a model that is mostly strings, dates included, a company-and-number
 * key for Guid lookup, and a service whose Import returns a bool. Company, Closed and NoDelete are
 * nullable ints.
 */
using System;

namespace ZalsaLio.Core.Services.ImportedProject;

public interface IImportedProjectModel
{
    string CodeOfProject { get; }
    int? Company { get; }
    string Name { get; }
    string DateOfBeginning { get; }
    string DateOfEnd { get; }
    string DateOfClosure { get; }
    string ResponsibleOfProject { get; }
    string CustomerNumber { get; }
    string CustomerName { get; }
    string OurOrderNumber { get; }
    string CustomerOrderNumber { get; }
    string CustomerReferenceName { get; }
    string Telephone { get; }
    string Fax { get; }
    string NoteAboutWorkplace { get; }
    string NoteAboutWorkplace2 { get; }
    string Note1 { get; }
    string Note2 { get; }
    string Note3 { get; }
    string Note4 { get; }
    string ChartOfAccountsType { get; }
    int? Closed { get; }
    /// <summary>
    /// GuidId is a non-nullable Guid, unlike the Guid? fields of the other imported models, so
    /// every project model supplies one.
    /// </summary>
    Guid GuidId { get; }
    int? NoDelete { get; }
}

public interface IImportedProjectService
{
    bool Import(IImportedProjectModel model);
    void DeleteAll(int companyId);
    Guid? GetGuidId(IProjectGuidIdModel model);
}

public interface IProjectGuidIdModel
{
    int CompanyId { get; }
    string ProjectNumber { get; }
}
