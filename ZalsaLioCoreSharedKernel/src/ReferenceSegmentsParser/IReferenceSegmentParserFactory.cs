/*
 * Lets a caller ask whether a factory handles a reference type, then create that type's parser.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser;

public interface IReferenceSegmentParserFactory
{
    bool AppliesTo(ReferenceType referenceType);
    IReferenceSegmentsParser Create();
}
