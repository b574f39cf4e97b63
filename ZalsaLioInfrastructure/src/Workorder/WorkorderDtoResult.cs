/*
 * Identifies a work order by its integer Id alone.
 */
using ZalsaLio.Core.Infrastructure.Workorder;

namespace ZalsaLio.Infrastructure.Workorder;

public class WorkorderDtoResult : IWorkorderDtoResult
{
    public int Id { get; set; }
}
