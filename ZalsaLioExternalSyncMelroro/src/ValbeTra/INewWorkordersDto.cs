using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    /// <summary>
    /// Input to IValbeTraRepository.GetNewWorkorders. FetchFrom and SyncCreated are two separate
    /// DateTime values.
    /// </summary>
    public interface INewWorkordersDto
    {
        DateTime FetchFrom { get; }
        IEnumerable<DynamicQuery> Queries { get; }
        string ExternalSystem { get; }
        DateTime SyncCreated { get; }
    }
}
