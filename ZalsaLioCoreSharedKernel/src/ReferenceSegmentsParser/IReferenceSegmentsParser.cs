/*
 * Parses a reference string into segments, returning false when parsing fails.
 */
using ZalsaLio.Core.Types.ReferenceSegments;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;

public interface IReferenceSegmentsParser
{
    bool TryParse(string reference, out IReferenceSegments segments);
}
