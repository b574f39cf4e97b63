/*
 * Looks up a supplier's name by its number with one parameterized SQL query that joins
 * object_value to the "article_supplier" property. The EDI note import uses the result to check
 * the note's supplier name.
 */
using System.Data.SqlClient;
using ZalsaLio.Core.SharedKernel.Configuration;

namespace ZalsaLio.ExternalSync.Edi.Shared
{
    /// <summary>
    /// Reads the name of an article supplier (object_value of the "article_supplier" property) by
    /// its number.
    /// </summary>
    public class SupplierNameResolver : ISupplierNameResolver
    {
        private readonly ISystemOptions _options;

        public SupplierNameResolver(ISystemOptions options) => _options = options;

        public bool TryResolve(int? supplierNumber, out string supplierName)
        {
            supplierName = null;
            // With no number there is no query, and the result is false with the name left null.
            if (supplierNumber == null)
                return false;

            using (var connection = new SqlConnection(_options.DatabaseConnectionString))
            using (var command = new SqlCommand("SELECT v.str_name FROM object_value v JOIN object_property p ON p.id = v.int_property WHERE p.str_name = 'article_supplier' AND v.int_no = @no", connection))
            {
                command.Parameters.AddWithValue("@no", supplierNumber.Value);
                connection.Open();
                // ExecuteScalar gives null when no row matches, and the as-cast also turns a
                // non-string value into null, so both cases end as a failed lookup.
                supplierName = command.ExecuteScalar() as string;
            }
            return !string.IsNullOrEmpty(supplierName);
        }
    }
}
