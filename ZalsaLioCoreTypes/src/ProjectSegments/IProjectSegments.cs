/*
 * Three non-nullable integer project segments, from Project0 to Project2.
 */
namespace ZalsaLio.Core.Types.ProjectSegments;

public interface IProjectSegments
{
	int Project0 { get; }
	int Project1 { get; }
	int Project2 { get; }
}
