namespace ZalsaLio.BackgroundWorkers.ExportEnvironments.Service
{
    /// <summary>
    /// Body of POST Users/removesubdivision. No caller builds one yet, so no field is declared.
    /// </summary>
    public class RemoveUserFromSubdivisionRequest
    {
    }
}
