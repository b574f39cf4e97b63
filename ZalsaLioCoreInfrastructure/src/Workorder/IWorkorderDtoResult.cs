/*
 * A result shape that exposes only a workorder's numeric identifier and nothing else.
 */
namespace ZalsaLio.Core.Infrastructure.Workorder
{
    public interface IWorkorderDtoResult
    {
        int Id { get; }
    }
}
