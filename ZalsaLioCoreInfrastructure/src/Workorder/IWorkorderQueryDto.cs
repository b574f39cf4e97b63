/*
 * Input to GetModifiedWorkorderStatus, carrying a sequence of IDynamicQuery items.
 */
using ZalsaLio.Core.Types.DynamicQuery;
using System.Collections.Generic;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IWorkorderQueryDto
    {
        IEnumerable<IDynamicQuery> DynamicQueries { get; }
    }
}
