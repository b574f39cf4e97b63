/*
 * Declares currency import: a code under a required company id, with a bool from Import and a
 * per-company DeleteAll.
 */
namespace ZalsaLio.Core.Services.ImportedCurrency;

public interface IImportedCurrencyModel
{
    int Company { get; }
    string Code { get; }
    int? NoDelete { get; }
}

public interface IImportedCurrencyService
{
    bool Import(IImportedCurrencyModel model);
    void DeleteAll(int companyId);
}
