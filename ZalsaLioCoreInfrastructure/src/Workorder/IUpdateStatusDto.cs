/*
 * Input to UpdateStatus: the workorder identifier and the WorkorderStatus to set.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IUpdateStatusDto
    {
        int Id { get; }
        WorkorderStatus Status { get; }
    }
}
