/*
 * Declares listing all work orders, with no filter parameters.
 */
using System.Collections.Generic;
using ZalsaLio.EntityFramework;

namespace ZalsaLio.ExternalSync.Also.Interfaces
{
    public interface IWorkorderRepository
    {
        IEnumerable<Workorder> ListAll();
    }
}
