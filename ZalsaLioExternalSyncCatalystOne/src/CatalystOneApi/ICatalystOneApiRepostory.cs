/*
 * Reads users, optionally only those changed after a cutoff, and writes users back in bulk.
 */
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.CatalystOne.CatalystOneApi
{
    public interface ICatalystOneApiRepostory
    {
        IEnumerable<User> GetEmployees(IEmployeeDto dto);
        
        void UpdateEmployees(IEnumerable<User> users);
    }
}
