using System.IO.Abstractions;
using ZalsaLio.ExternalSync.Edi.Suppliers.Elkedjan.ArticlePrice;

namespace ZalsaLio.ExternalSync.Edi.Suppliers.Ahlsell.ArticlePrice;

/// <summary>
/// Ahlsell sends the same fixed-width article file and discount file as Elkedjan.
/// </summary>
public class AhlsellArticlePriceParser : ElkedjanArticlePriceParser
{
    public AhlsellArticlePriceParser(IAhlsellArticlePriceImportConfig config, IFileSystem fileSystem) : base(config, fileSystem)
    {
    }
}
