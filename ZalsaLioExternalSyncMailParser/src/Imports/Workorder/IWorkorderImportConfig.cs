/*
 * Read-only settings for a workorder mail import: a pattern with a pre-processing pattern and its
 * replacement, system, company and sync identifiers, mail addresses and text to append, a project
 * number, and a ValbeTra URL, username and password.
 */
namespace ZalsaLio.ExternalSync.MailParser.Imports.Workorder
{
    public interface IWorkorderImportConfig
    {
        string Pattern { get; }
        string DeveloperMail { get; }
        string PreProcessPattern { get; }
        string PreProccessReplaceWith { get; }
        string SystemId { get; }
        int CompanyId { get; }
        int SyncId { get; }
        string MailAddress { get; }
        string AppendToMail { get; }
        string ProjectNumber { get; }
        string ValbeTraUrl { get; }
        string ValbeTraUsername { get; }
        string ValbeTraPassword { get; }
    }
}
