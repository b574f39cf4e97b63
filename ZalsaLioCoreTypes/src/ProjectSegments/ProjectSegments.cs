/*
 * Holds three settable integers, Project0 through Project2, implementing IProjectSegments.
 */
namespace ZalsaLio.Core.Types.ProjectSegments;

public class ProjectSegments : IProjectSegments
{
    public int Project0 { get; set; }
    public int Project1 { get; set; }
    public int Project2 { get; set; }
}
