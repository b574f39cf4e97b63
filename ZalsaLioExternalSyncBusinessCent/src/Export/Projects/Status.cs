namespace ZalsaLio.ExternalSync.BusinessCentral.Export.Projects;

/// <summary>
/// Project status (int_status of the project row) as the project exports read it.
/// </summary>
public enum Status
{
    Lead = 1,
    Opportunity = 2,
    PendingProject = 3,
    Closed = 4,
    Historic = 5
}
