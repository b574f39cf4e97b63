/*
 * Declares article creation and lookup by article number, as used by both factories.
 */
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface IArticleRepository
    {
        article Add(article obj);
        article GetByArticleNo(string articleNo);
    }
}
