/*
 * Maps a reference type to a segments parser; how the parser is chosen is left to implementations.
 */
using ZalsaLio.Core.Types.Enums;

namespace ZalsaLio.Core.SharedKernel.ReferenceSegmentsParser
{
    public interface IReferenceSegmentParserStrategy
    {
        IReferenceSegmentsParser Create(ReferenceType referenceType);
    }
}
