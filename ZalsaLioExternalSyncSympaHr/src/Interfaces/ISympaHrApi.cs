/*
 * Hides the SympaHR employee fetch so the imports can work with any implementation.
 */
using ZalsaLio.ExternalSync.SympaHr.Models;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.SympaHr.Interfaces
{
    public interface ISympaHrApi
    {
        IEnumerable<Employee> GetEmployees();
    }
}
