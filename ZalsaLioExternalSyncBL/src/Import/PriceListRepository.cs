/*
 * Each call builds a fresh list of six price lists. "1" to "5" read SellPrice1 to SellPrice5 and
 * "6" reads CostPrice, each giving 0 when the article's price is null.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.BL.Import;

public static class PriceListRepository
{
    public static ICollection<PriceList> GetPriceLists() 
    {
        return
        [
            new PriceList("1", "Utpris 1", (article) => article.SellPrice1 ?? 0),
            new PriceList("2", "Utpris 2", (article) => article.SellPrice2 ?? 0),
            new PriceList("3", "Utpris 3", (article) => article.SellPrice3 ?? 0),
            new PriceList("4", "Utpris 4", (article) => article.SellPrice4 ?? 0),
            new PriceList("5", "Utpris 5", (article) => article.SellPrice5 ?? 0),
            new PriceList("6", "Inpris", (article) => article.CostPrice ?? 0)
        ];
    }
}
