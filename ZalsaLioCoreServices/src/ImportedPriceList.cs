/*
 * Declares price-list import. Import and ImportIfMissing take the same model, but only
 * ImportIfMissing returns a bool. DeleteAll takes a company id.
 */
namespace ZalsaLio.Core.Services.ImportedPriceList;

public interface IImportedPriceListModel
{
    string No { get; }
    int? Company { get; }
    string Name { get; }
    string Note { get; }
    int? NoDelete { get; }
}

public interface IImportedPriceListService
{
    void Import(IImportedPriceListModel model);
    bool ImportIfMissing(IImportedPriceListModel model);
    void DeleteAll(int companyId);
}
