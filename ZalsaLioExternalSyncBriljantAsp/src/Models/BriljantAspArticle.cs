/*
 * Article row from far, with every column, the price included, kept as text.
 */
namespace ZalsaLio.ExternalSync.BriljantAsp.Models
{
    public class BriljantAspArticle
    {
        public string PriceBuy { get; set; }
        public string Name { get; set; }
        public string ArticleNumber { get; set; }
    }
}
