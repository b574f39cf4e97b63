/*
 * Adds an optional work order id to the three project segments.
 */
using ZalsaLio.Core.Types.ProjectSegments;

namespace ZalsaLio.Core.Types.ReferenceSegments;

public interface IReferenceSegments : IProjectSegments
{
	int? WorkorderId { get; }
}
