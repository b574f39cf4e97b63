/*
 * Read-only options giving two integer lengths and one boolean for project formats.
 */
namespace ZalsaLio.Core.SharedKernel.Configuration
{
    public interface IProjectSegmentsOptions
    {
        int ProjectFormat0Length { get; }
        int ProjectFormat1Length { get; }
        bool ProjectFormatWithoutDash { get; }
    }
}
