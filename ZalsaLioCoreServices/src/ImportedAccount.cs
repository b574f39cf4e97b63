/*
 * Declares account import over a nullable company and a number string. Inactive is a plain bool,
 * while the other flags are nullable ints, and DeleteAll takes only a company id.
 */
namespace ZalsaLio.Core.Services.ImportedAccount;

public interface IImportedAccountModel
{
    int? Company { get; }
    string Number { get; }
    string Text { get; }
    int? ProjectAllowed { get; }
    int? ProfitCentreAllowed { get; }
    bool Inactive { get; }
    int? NoExport { get; }
}

public interface IImportedAccountService
{
    void Import(IImportedAccountModel model);
    void DeleteAll(int companyId);
}
