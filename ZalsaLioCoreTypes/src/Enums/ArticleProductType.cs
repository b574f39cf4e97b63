/*
 * Has a single member, 2; the default value 0 has no name.
 */
namespace ZalsaLio.Core.Types.Enums
{
    public enum ArticleProductType
    {
        Forbrukning = 2,
    }
}
