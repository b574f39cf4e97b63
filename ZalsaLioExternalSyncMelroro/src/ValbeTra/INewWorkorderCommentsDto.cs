using System;
using System.Collections.Generic;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    /// <summary>
    /// Input to IValbeTraRepository.GetNewWorkorderComments. Unlike INewWorkordersDto, it carries
    /// no ExternalSystem or SyncCreated.
    /// </summary>
    public interface INewWorkorderCommentsDto
    {
        DateTime FetchFrom { get; }
        IEnumerable<DynamicQuery> Queries { get; }
    }
}
