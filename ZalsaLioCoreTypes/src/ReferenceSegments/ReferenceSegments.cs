/*
 * Carries a nullable workorder id and three project segment numbers, serving as both reference and
 * project segments.
 */
using ZalsaLio.Core.Types.ProjectSegments;

namespace ZalsaLio.Core.Types.ReferenceSegments
{
	public class ReferenceSegments : IReferenceSegments, IProjectSegments
	{
		public int? WorkorderId { get; set; }
		public int Project0 { get; set; }
		public int Project1 { get; set; }
		public int Project2 { get; set; }
	}
}
