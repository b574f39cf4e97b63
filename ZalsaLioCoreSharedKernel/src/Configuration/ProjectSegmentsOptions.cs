/*
 * Settable options for project number segments: the lengths of format 0 and format 1, and a flag
 * for formatting without a dash.
 */
namespace ZalsaLio.Core.SharedKernel.Configuration
{
    public class ProjectSegmentsOptions : IProjectSegmentsOptions
    {
        public int ProjectFormat0Length { get; set; }
        public int ProjectFormat1Length { get; set; }
        public bool ProjectFormatWithoutDash { get; set; }
    }
}
