/*
 * Supplies the raw import text, which Run parses in one piece.
 */
namespace ZalsaLio.ExternalSync.SupplierFraud.Interfaces
{
    public interface IDataReader
    {
        string GetString();
    }
}
