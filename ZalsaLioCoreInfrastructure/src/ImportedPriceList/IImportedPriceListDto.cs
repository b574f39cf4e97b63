/*
 * One price list with its number, name and note for a company.
 */
namespace ZalsaLio.Core.Infrastructure.ImportedPriceList
{
    public interface IImportedPriceListDto
    {
        string No { get; }
        int? Company { get; }
        string Name { get; }
        string Note { get; }
        int? NoDelete { get; }
    }
}
