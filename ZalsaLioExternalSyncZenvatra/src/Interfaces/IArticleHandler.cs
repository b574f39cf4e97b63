/*
 * Declares the article import step, which takes a parsed note, its matched wholesaler, the
 * category table and the file name used for logging.
 */
using ZalsaLio.ExternalSync.Zenvatra.ApiClient.Import;
using ZalsaLio.ExternalSync.Zenvatra.Import.Models;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Zenvatra.Interfaces
{
    /// <summary>
    /// Interface defining the article import.
    /// </summary>
    public interface IArticleHandler
    {
        bool ImportOrUpdateArticle(EdiNoteDto edi, CustomerWholeSaler cusomerWholeSaler, Dictionary<string, Dictionary<string, int?>> categories, string file);
    }
}
