using System.Data.Entity.SqlServer;
using Microsoft.SqlServer.Types;

namespace ZalsaLio.EntityFramework.SqlServerTypes
{
    /// <summary>
    /// Utilities for setting SQL Provider services
    /// </summary>
    public class SqlProviderServicesUtility
    {
        /// <summary>
        /// Sets the SQL Server types assembly name to match this
        /// assembly version.  This is necessary for deployment of web apps that use EF 6.
        /// </summary>
        /// <param name="rootApplicationPath">root application path</param>
        public static void SetSqlServerTypesAssemblyName(string rootApplicationPath)
        {
            // Native SQL Server type libraries are loaded from the application path first.
            Utilities.LoadNativeAssemblies(rootApplicationPath);
            // EF then uses the full name, version included, of the assembly actually holding
            // SqlGeography.
            SqlProviderServices.SqlServerTypesAssemblyName = typeof (SqlGeography).Assembly.FullName;
            // Where the native library is missing, geography text is read by NetTopologySuite instead.
            ManagedGeography.Register();
        }
    }
}
