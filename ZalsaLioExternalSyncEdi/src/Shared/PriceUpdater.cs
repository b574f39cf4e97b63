namespace ZalsaLio.ExternalSync.Edi.Shared
{
    /// <summary>
    /// Hands the note's price update to the Zenvatra part's handler, which calls the system's
    /// edinote_priceupdate page.
    /// </summary>
    public class PriceUpdater : IPriceUpdater
    {
        private readonly Zenvatra.Interfaces.IPriceUpdater _priceUpdater;

        public PriceUpdater(Zenvatra.Interfaces.IPriceUpdater priceUpdater) => _priceUpdater = priceUpdater;

        public void UpdateEdiPrices(int id, bool skipArticleUnitMatch) => _priceUpdater.UpdateEdiPrices(id, skipArticleUnitMatch);
    }
}
