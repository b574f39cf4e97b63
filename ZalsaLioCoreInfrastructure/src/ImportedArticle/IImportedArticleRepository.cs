/*
 * Imports articles with a bool result, deletes a company's articles, and looks up an optional
 * article guid.
 */
using System;

namespace ZalsaLio.Core.Infrastructure.ImportedArticle
{
    public interface IImportedArticleRepository
    {
        bool Import(IImportedArticleDto dto);
        void DeleteAll(int companyId);
        Guid? GetGuidId(IArticleGuidIdDto dto);
    }
}
