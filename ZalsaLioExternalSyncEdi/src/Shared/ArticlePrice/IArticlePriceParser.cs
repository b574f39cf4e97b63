/*
 * Parser contract; returning false makes Run throw UnknownFileFormatException.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Edi.Shared.ArticlePrice
{
    public interface IArticlePriceParser
    {
        bool TryParse(out IEnumerable<EdiArticle> articles);
    }
}
