using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.ExternalSync.Melroro.ValbeTra
{
    /// <summary>
    /// Status must be a value of the shared WorkorderStatus enum in ZalsaLio.Core.Types.Enums.
    /// </summary>
    public interface IUpdateWorkorderStatusDto
    {
        int Id { get; }
        WorkorderStatus Status { get; }
    }
}
