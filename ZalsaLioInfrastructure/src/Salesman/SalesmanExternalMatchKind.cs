/*
 * Enumeration of four outcomes with fixed values zero to three.
 */
namespace ZalsaLio.Infrastructure.Salesman
{
    public enum SalesmanExternalMatchKind
    {
        Found = 0,
        Adopted = 1,
        Ambiguous = 2,
        New = 3
    }
}
