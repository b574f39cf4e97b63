namespace ZalsaLio.ExternalSync.Zenvatra.Interfaces
{
    /// <summary>
    /// Update prices for edi
    /// </summary>
    public interface IPriceUpdater
    {
        /// <summary>
        /// Updates prices for edi
        /// </summary>
        /// <param name="id">The edi id</param>
        /// <param name="skipArticleUnitMatch">Whether or not to skip the article unit match</param>
        void UpdateEdiPrices(int id, bool skipArticleUnitMatch); 
    }
}
