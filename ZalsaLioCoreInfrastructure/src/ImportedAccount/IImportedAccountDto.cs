/*
 * One account to import for a company; Inactive is a bool while the other flags are nullable ints.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedAccount
{
    public interface IImportedAccountDto
    {
        int? Company { get; }
        string Number { get; }
        string Text { get; }
        int? ProjectAllowed { get; }
        int? ProfitCentreAllowed { get; }
        bool Inactive { get; }
        int? NoExport { get; }
    }
}
