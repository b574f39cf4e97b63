/*
 * Updates the prices of the EDI identified by id, optionally skipping article unit matching.
 */
namespace ZalsaLio.ExternalSync.Edi.Shared
{
    public interface IPriceUpdater
    {
        void UpdateEdiPrices(int id, bool skipArticleUnitMatch);
    }
}
