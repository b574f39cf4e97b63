/*
 * Names a price list by number and name and holds the function that reads that list's price from
 * an article.
 */
using ZalsaLio.ExternalSync.BL.ApiClient.Import;
using System;

namespace ZalsaLio.ExternalSync.BL.Import;

public class PriceList
{
    public PriceList(string no, string name, Func<ArticleResponse, decimal> articlePrice)
    {
        No = no;
        Name = name;
        GetArticlePrice = articlePrice;
    }

    public string No { get; set; }
    public string Name { get; set; }
    public Func<ArticleResponse, decimal> GetArticlePrice { get; }
}
