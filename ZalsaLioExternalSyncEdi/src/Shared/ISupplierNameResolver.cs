/*
 * Resolves a supplier number to a name; false when no name is found.
 */
namespace ZalsaLio.ExternalSync.Edi.Shared
{
    public interface ISupplierNameResolver
    {
        bool TryResolve(int? supplierNumber, out string supplierName);
    }
}
